' Collects the options for an MSR-wise monthly target/sale analysis through one or two selection
' dialogs, records them on the caller's display stack and then runs the report with them. It first
' settles the date range in the shared cdt1/cdt2 fields, either from the company year or from a
' date dialog. It then shows SK_FrmCusparty through Sk_LoadCusparty and reads its four grids into
' comma lists and 0/1 flags, optionally running a second round for product category levels. If the
' first flag is set, the dates are widened to whole months. The same values fill one DispRecord
' row and the call to Sk_MSRTgtSaleAnalysis_100210, and a rejected or empty selection ends the
' function without a result.
Imports System.Collections.Specialized

Partial Public Class PmsMGTReportNet4

    Function Sk_MSRTgtSaleAnalysis_100210_Main(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String)
        ' Any failing statement, such as a grid lookup past its last row or a failed query, is
        ' skipped and execution carries on with whatever values the variables already hold.
        On Error Resume Next
        Dim sSQL As Object
        Dim sOutputFrom, sOutputTo As Object
        Dim sMatch1, sDispCaption1, sFilterCondition1, sRelateFields1 As Object
        Dim sMatch2, sDispCaption2, sFilterCondition2, sRelateFields2 As Object
        Dim sMatch3, sDispCaption3, sFilterCondition3, sRelateFields3 As Object
        Dim sMatch4, sDispCaption4, sFilterCondition4, sRelateFields4 As Object
        Dim nMat As Object
        Dim bValReCalSubRep As Object
        Dim numval As Object
        Dim k As Object
        Dim nstr1, nstr11, nstr4 As Object
        Dim bnCount1, bnCount2, bnCount3, bnCount4, bnCount5 As Object
        Dim nstate2 As Object
        Dim tempmonth, tempyear, tempmonth2, tempyear2 As Object
        Dim clsobj As New clsPmsErrorLog
        '-------------- File Open Coding here  ----------------
        Dim dbLocal As New ADODB.Connection
        dbLocal.Open(constring)

        '-------------- End of Open Coding ----------------
        cdt1 = cddt1
        cdt2 = cddt2

        Dim sSubCaption As Object

        ' When UseReportDateUniv is False, the company year fills in missing dates and the date
        ' dialog is always shown; when it is True, the dialog appears only if a date is missing.
        If UseReportDateUniv = False Then
            Dim ysrs As New ADODB.Recordset
            sSQL = "SELECT yearfrom, yearto,prefix From company"
            ysrs.Open(sSQL, dbLocal, ADODB.CursorTypeEnum.adOpenStatic)
            ' A value that is not a date, or that equals the midnight-only text "12:00:00 AM",
            ' counts as not supplied, and the company's yearfrom and yearto replace both ends of
            ' the range.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = CDate(ysrs("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(ysrs("yearto").Value)
                cdt1.AddDays(+1)

                h_cdt1 = CDate(ysrs("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            ysrs.Close()
            ' A return of 5 from the date dialog closes the connection and ends the function with
            ' no dictionary returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                dbLocal.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    dbLocal.Close()
                    Exit Function
                End If
            End If

        End If
        ' The output strings are fixed to MM/dd/yyyy; they are rebuilt later, whether or not the
        ' whole-month widening applies.
        sOutputFrom = Format$(cdt1, "MM/dd/yyyy")
        sOutputTo = Format$(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' If either date is still invalid after the dialog, nothing is returned.
        If IsDate(cdt1) = False Then
            Exit Function
        End If

        If IsDate(cdt2) = False Then
            Exit Function
        End If

        Dim rsCusparty As New ADODB.Recordset
        Dim rsCusparty1 As New ADODB.Recordset

        ' Four lists feed the first dialog: pipe-prefixed choices, MSR names, distinct product
        ' groups and five option names. Each caption, filter and relate-field string describes the
        ' list next to it.
        sMatch1 = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
        sDispCaption1 = "SELECT"
        sFilterCondition1 = "3000"
        sRelateFields1 = "1"
        sMatch2 = "Select msrname From msr Order By msrname"
        sDispCaption2 = "M.S.R NAME"
        sFilterCondition2 = "3000"
        sRelateFields2 = "1"
        sMatch3 = "Select Distinct Groupname As Grp From Product order by Groupname"
        sDispCaption3 = "PRODUCT GROUP"
        sFilterCondition3 = "3000"
        sRelateFields3 = "1"
        sMatch4 = "WITH MONTHLY BREAKUP,ROUNDED AMT FIGURE,PRINT ASM NAME,PRINT HQR NAME,USE MSR-TO-MSR CONVERSION"
        sDispCaption4 = "SELECT"
        sFilterCondition4 = "3000"
        sRelateFields4 = "1"

        ' The LevelProducts row count decides whether the dialog offers a product category
        ' sub-option. Only a count above zero allows the second round below, and nMat is also
        ' passed to the report.
        rsCusparty.Open("Select * From LevelProducts", dbLocal, ADODB.CursorTypeEnum.adOpenStatic)
        nMat = rsCusparty.RecordCount
        rsCusparty.Close()
        If Val(nMat) > 0 Then
            sSubCaption = "PRODUCT CATEGORY SELECTION"
        Else
            sSubCaption = ""
        End If

        Call Sk_LoadCusparty(sMatch1, 1, sDispCaption1, sFilterCondition1, sRelateFields1, 1, dbLocal, 0, "", sSubCaption, sMatch2, 0, sDispCaption2, sFilterCondition2, sRelateFields2, 1, dbLocal, sMatch3, 0, sDispCaption3, sFilterCondition3, sRelateFields3, 1, dbLocal, sMatch4, 1, sDispCaption4, sFilterCondition4, sRelateFields4, 1, dbLocal, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A ticked reject box closes the connection and falls through to the end, returning
        ' nothing, just like a first grid holding only its header row.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            dbLocal.Close()
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                dbLocal.Close()
                Exit Function
            End If

            ' First row ticked and second not gives 1, second only gives 2, and both or neither
            ' gives 3, so an empty choice behaves like choosing both.
            If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                    bValReCalSubRep = 3
                Else
                    bValReCalSubRep = 1
                End If
            Else
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                    bValReCalSubRep = 2
                Else
                    bValReCalSubRep = 3
                End If
            End If

            ' This uses two passes: the first sets numval to 5 if any row is ticked, and the
            ' second collects only ticked rows, or every row when none is ticked. Column 2 values
            ' are single-quoted and comma-joined, so names A and B give 'A','B'.
            numval = 0
            For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 1)) = 1 Then
                    numval = 5
                    Exit For
                End If
            Next

            For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If numval = 0 Or Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 1)) = 1 Then
                    If nstr1 = "" Then
                        nstr1 = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 2) & "'"
                    Else
                        nstr1 = nstr1 & ",'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 2) & "'"
                    End If
                End If
            Next

            ' The product groups in the third grid go into nstr11 by the same two-pass rule.
            numval = 0
            For k = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(k, 1)) = 1 Then
                    numval = 5
                    Exit For
                End If
            Next

            For k = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If numval = 0 Or Val(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(k, 1)) = 1 Then
                    If nstr11 = "" Then
                        nstr11 = "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(k, 2) & "'"
                    Else
                        nstr11 = nstr11 & ",'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(k, 2) & "'"
                    End If
                End If
            Next

            ' Rows 1 to 5 of the fourth grid become the 0/1 flags bnCount1 to bnCount5. All five
            ' go to the report, and bnCount1 also drives the month widening below.
            If Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1)) = 1 Then
                bnCount1 = 1
            Else
                bnCount1 = 0
            End If

            If Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1)) = 1 Then
                bnCount2 = 1
            Else
                bnCount2 = 0
            End If

            If Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(3, 1)) = 1 Then
                bnCount3 = 1
            Else
                bnCount3 = 0
            End If

            If Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(4, 1)) = 1 Then
                bnCount4 = 1
            Else
                bnCount4 = 0
            End If

            If Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(5, 1)) = 1 Then
                bnCount5 = 1
            Else
                bnCount5 = 0
            End If

            ' The second round runs only when LevelProducts has rows and Check1 was ticked. It
            ' lists four category levels, and each level after the first also carries its parent
            ' level's number.
            If Val(nMat) > 0 And SK_FrmCusparty.Check1.Checked = True Then
                sMatch1 = "Select Sname,Sno From ProdLevel1 Order By Sname"
                sDispCaption1 = "CATEGORY-LEVEL1,NO"
                sFilterCondition1 = "3000,1"
                sRelateFields1 = "1,1"
                sMatch2 = "Select Sname,Sno,Level1no From ProdLevel2 Order By Sname::2=1"
                sDispCaption2 = "CATEGORY-LEVEL2,NO,Level1no"
                sFilterCondition2 = "3000,1,1"
                sRelateFields2 = "1,1,1"
                sMatch3 = "Select Sname,Sno,Level2no From ProdLevel3 Order By Sname::2=1"
                sDispCaption3 = "CATEGORY-LEVEL3,NO,Level2no"
                sFilterCondition3 = "3000,1,1"
                sRelateFields3 = "1,1,1"
                sMatch4 = "Select Sname,Sno,Level3no From ProdLevel4 Order By Sname::2=1"
                sDispCaption4 = "CATEGORY-LEVEL4,NO,Level3no"
                sFilterCondition4 = "3000,1,1"
                sRelateFields4 = "1,1,1"

                Call Sk_LoadCusparty(sMatch1, 0, sDispCaption1, sFilterCondition1, sRelateFields1, 1, dbLocal, 0, "", "GROUP BY PRODUCT CATEGORY", sMatch2, 0, sDispCaption2, sFilterCondition2, sRelateFields2, 1, dbLocal, sMatch3, 0, sDispCaption3, sFilterCondition3, sRelateFields3, 1, dbLocal, sMatch4, 0, sDispCaption4, sFilterCondition4, sRelateFields4, 1, dbLocal, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
                ' The connection is closed right after the second dialog because nothing later in
                ' this function queries it, so every exit below leaves it closed.
                dbLocal.Close()

                If SK_FrmCusparty.cbCheckReject.Checked = True Then
                    Exit Function
                End If

                ' If any of the four grids holds only its header row, the function ends without a
                ' result.
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    Exit Function
                End If

                If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                    Exit Function
                End If

                If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                    Exit Function
                End If

                If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
                    Exit Function
                End If

                numval = 0
                For k = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(k, 1)) = 1 Then
                        numval = 5
                        Exit For
                    End If
                Next

                ' Unlike the other lists, nstr4 takes column 3 values unquoted, so 4 and 7 give
                ' 4,7. Every row is taken when none is ticked.
                For k = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If numval = 0 Or Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(k, 1)) = 1 Then
                        If nstr4 = "" Then
                            nstr4 = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(k, 3)
                        Else
                            nstr4 = nstr4 & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(k, 3)
                        End If
                    End If
                Next

                If SK_FrmCusparty.Check1.Checked = True Then
                    nstate2 = 1
                Else
                    nstate2 = 0
                End If
            Else
                ' Without the second round, nstr4 stays empty and the connection is closed here
                ' instead.
                dbLocal.Close()
            End If

            ' The form is closed only after all its grids have been read, since every selection
            ' value above comes from its controls.
            SK_FrmCusparty.Close()

            ' With bnCount1 set, the start moves to the 1st of its month. The end moves to the 1st
            ' of its month, plus one month, minus one day, which is that month's last day: an end
            ' on the 10th of a 30-day month becomes the 30th, and a February end becomes the 28th
            ' or 29th.
            If Val(bnCount1) > 0 Then
                tempmonth = Format$(cdt1, "MM")
                tempyear = Format$(cdt1, "yyyy")

                cdt1 = DateSerial(tempyear, tempmonth, 1)

                tempmonth2 = Format$(cdt2, "MM")
                tempyear2 = Format$(cdt2, "yyyy")

                cdt2 = DateSerial(tempyear2, tempmonth2, 1)
                cdt2 = DateAdd("m", 1, cdt2)
                cdt2 = DateAdd("d", -1, cdt2)

                sOutputFrom = Format$(cdt1, "MM/dd/yyyy")
                sOutputTo = Format$(cdt2, "MM/dd/yyyy")
            Else
                sOutputFrom = Format$(cdt1, "MM/dd/yyyy")
                sOutputTo = Format$(cdt2, "MM/dd/yyyy")
            End If

            ' DispStack is passed ByVal, so the new depth reaches the caller only through key "1"
            ' of the returned dictionary.
            DispStack = DispStack + 1

            ' Column 0 joins title, "PMS" and 3 with pipes, and columns 1 and 2 hold the form and
            ' connection string. Columns 3 to 16 hold the same values, in the same order, as the
            ' report call below.
            DispRecord(DispStack, 0) = "MSR Wise Monthly Target/Sale Analysis" & "|" & "PMS" & "|" & CStr(3)
            DispRecord(DispStack, 1) = Form11
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = CStr(sOutputFrom)
            DispRecord(DispStack, 6) = CStr(sOutputTo)
            DispRecord(DispStack, 7) = CStr(bnCount1)
            DispRecord(DispStack, 8) = CStr(nstr4)
            DispRecord(DispStack, 9) = CStr(bnCount2)
            DispRecord(DispStack, 10) = CStr(bnCount3)
            DispRecord(DispStack, 11) = CStr(bnCount4)
            DispRecord(DispStack, 12) = CStr(bnCount5)
            DispRecord(DispStack, 13) = CStr(nstr11)
            DispRecord(DispStack, 14) = CStr(nstr1)
            DispRecord(DispStack, 15) = CStr(bValReCalSubRep)
            DispRecord(DispStack, 16) = CStr(nMat)

            ' The report receives the already-widened dates. LoginOperator is passed only here and
            ' is not recorded in DispRecord.
            Call Sk_MSRTgtSaleAnalysis_100210(Form11, constring, cdt1, cdt2, sOutputFrom, sOutputTo, bnCount1, nstr4, bnCount2, bnCount3, bnCount4, bnCount5, nstr11, nstr1, bValReCalSubRep, nMat, LoginOperator)

            ' retval11 is not declared in this function. The dictionary maps "1" to the stack
            ' depth and "2" to DispRecord, and every earlier exit returns no dictionary at all.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            Return retval11
        End If
    End Function
End Class
