' Prepares and launches the headquarters-wise product sale report: it settles the date range,
' shows a selection form for invoice type and districts, records the run on the caller's display
' stack, then hands everything to SK_HQRWiseGroupwiseProdSaleReport. When UseReportDateUniv is
' False, a missing range falls back to the company table's yearfrom and yearto, and the date
' dialog is shown. The first grid of the selection form yields a type code, and the second yields
' a comma-joined list of district values. Each exit path closes the connection, and the cancel
' paths return Nothing instead of the dictionary.
Option Strict Off
Option Explicit On
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Imports System.Data.OleDb


Partial Public Class PmsMGTReportNet4



    Function SK_HQRWiseGroupwiseProdSaleReport_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement (connection, query, grid read, conversion) is skipped silently and
        ' execution goes on, so later variables may keep default values rather than raising an
        ' error.
        On Error Resume Next
        Dim errobj As New clsPmsErrorLog

        Dim outCon As New ADODB.Connection
        outCon.Open(constring)

        ' Clears the caller's grid and captions first, so output from a previous report is not
        ' left on screen.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0
        myform.Label3.Text = ""
        myform.Text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        Dim cd1 As String
        Dim cdtxt1, cdtxt2 As String


        If UseReportDateUniv = False Then
            Dim rsdunetdate As New ADODB.Recordset

            cd1 = "SELECT yearfrom, yearto,prefix From company"
            rsdunetdate.Open(cd1, outCon, ADODB.CursorTypeEnum.adOpenStatic)
            cdtxt1 = ""
            cdtxt2 = ""

            ' A range end that is not a date or equals the string "12:00:00 AM" counts as not
            ' supplied, and both ends are then taken from the company row.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = CDate(rsdunetdate.Fields("yearfrom").Value)
                DateAdd("d", -1, cdt1)
                cdt2 = CDate(rsdunetdate.Fields("yearto").Value)
                DateAdd("d", 1, cdt1)
                cdtxt1 = rsdunetdate.Fields("yearfrom").Value
                DateAdd("d", -1, cdt1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsdunetdate.Close()

            ' In this branch the date dialog is always shown, and a return of 5 ends the method
            ' with no report.
            If Sk_ModGlobal.Sk_CallDateDialog(constring, letterformat) = 5 Then
                outCon.Close()
                Exit Function
            End If


        Else
            ' In this branch the dialog appears only when the incoming range is not usable.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_ModGlobal.Sk_CallDateDialog(constring, letterformat) = 5 Then

                    outCon.Close()
                    Exit Function
                End If
            End If

        End If


        ' These fixed MM/dd/yyyy strings are the forms stored in DispRecord slots 3 and 4 and
        ' passed to the report.
        cdtxt1 = Format(cdt1, "MM/dd/yyyy")
        cdtxt2 = Format(cdt2, "MM/dd/yyyy")

        Dim rptdate1, rptdate2 As Date
        rptdate1 = cdt1
        rptdate2 = cdt2
        cddt1 = cdt1
        cddt2 = cdt2

        Dim tmpDate As Date
        Dim cnt As Integer
        Dim month1, MonthName As String
        tmpDate = cdt1
        Dim datearray1(), datevaluarray() As String
        ' Steps one month at a time from the start date while it stays within the end date. For
        ' example, 15 Jan to 10 Mar visits 15 Jan and 15 Feb, then stops at 15 Mar, so cnt is 2.
        While tmpDate <= cdt2
            If month1 = "" Then
                month1 = Format(tmpDate, "MMM yy")
            Else
                month1 = month1 & "," & Format(tmpDate, "MMM yy")
            End If
            tmpDate = DateAdd("M", 1, tmpDate)
            cnt = cnt + 1
        End While

        ReDim datearray1(cnt)
        ReDim datevaluarray(cnt)
        Dim qrystring1, headerstr, colwidthstr, msstr, showsubtitle1, SqlHeader1 As String
        Dim qrysubleft, qrysubright, qrysubbottom As String
        qrystring1 = "Select DISTRICTNAME,DISTRICTNO From DISTRICT order By DISTRICTNAME"
        headerstr = "DISTRICT NAME, DISTRICT NO"
        colwidthstr = "3000,1000"
        cd1 = "|SL|SALE,TRANSFEROUT"
        msstr = "3000"
        showsubtitle1 = "1"
        SqlHeader1 = "SELECT TYPE"
        Dim Reptexthead As String = "Select Invoice Type / District Wise Report"

        ' Shows the selection form, which is loaded with the invoice-type list and the district
        ' query. Its choices are read back from SK_FrmCusparty's controls below.
        Call Sk_ModCusparty.Sk_LoadCusparty(cd1, CType(1, Long), SqlHeader1, msstr, showsubtitle1, CType(1, Long), outCon, CType(0, Long), "", "", qrystring1, CType(0, Long), headerstr, colwidthstr, CStr(0), CType(1, Long), outCon, "", CType(0, Long), "", "", "", CType(0, Long), Nothing, "", CType(0, Long), "", "", "", CType(0, Long), Nothing, "", CType(0, Long), CType(0, Long), CType(0, Long), CType(0, Long), CType(0, Long), CType(0, Long), CType(0, Long), False, Reptexthead, "", "", False)


        ' Ticking Reject closes the connection and falls through to the end, which returns
        ' Nothing.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            outCon.Close()
        Else
            Dim type1, type As Integer
            ' A grid with only one row has no choice rows, so there is nothing to report.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                outCon.Close()
                Exit Function
            Else
                ' And binds tighter than Or, so 3 covers both rows ticked or both unticked, 1
                ' covers only row 1 ticked, and 2 covers only row 2 ticked.
                If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 And CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Or CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 0 And CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 0 Then
                    type = 3
                ElseIf CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
                    type = 1
                ElseIf CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                    type = 2
                End If
            End If
            Dim prevselectdcount As Integer = 0
            Dim districtList As String
            Dim districtCount, storedCount As Integer
            Dim ii As Object
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                outCon.Close()
                Exit Function
            Else
                ' Rows whose column 1 holds 1 are ticked, and column 3 of each ticked row is
                ' appended to the list.
                For ii = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ii, 1)) = 1 Then
                        If districtList = "" Then
                            districtList = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ii, 3)
                        Else
                            districtList = districtList & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ii, 3)
                        End If
                        districtCount = districtCount + 1
                        prevselectdcount = prevselectdcount + 1
                    End If
                Next

                Dim ij As Object
                ' With nothing ticked, every row is taken instead. For example, four unticked rows
                ' give a four-item list and a count of 4.
                If prevselectdcount = 0 Then
                    For ij = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If districtList = "" Then
                            districtList = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ij, 3)
                        Else
                            districtList = districtList & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ij, 3)
                        End If
                        districtCount = districtCount + 1
                        prevselectdcount = prevselectdcount + 1
                    Next
                End If

                If districtList = "" Then
                    outCon.Close()
                    Exit Function
                End If
            End If

            ' The report call gets only constring, so this connection is not needed past this
            ' point.
            outCon.Close()


            ' Pushes one entry onto the display stack. Slot 0 holds the pipe-joined report
            ' caption, and slots 1–8 keep the form, connection string, dates, district list and
            ' count.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "HQtr Wise Product Sale Report|PMS|" & CStr(5)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cdtxt1
            DispRecord(DispStack, 4) = cdtxt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = districtList
            storedCount = districtCount
            DispRecord(DispStack, 8) = CStr(storedCount)


            ' prevselectdcount and districtCount rise together above, so the count passed here
            ' matches the one stored in slot 8.
            SK_HQRWiseGroupwiseProdSaleReport(myform, constring, cdtxt1, cdtxt2, cdt1, cdt2, type, districtList, prevselectdcount, LoginOperator, RptMenuPath, RptLegend, 0)


            ' Keys "1" and "2" return the incremented stack counter and the record array, because
            ' the caller's own DispStack argument does not receive the increment.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            Return retval11

        End If
    End Function

End Class
