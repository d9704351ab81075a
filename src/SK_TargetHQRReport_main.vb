' Builds the headquarters-wise target detail report. It first settles the date range, taken from
' the caller, from the company year range or from a date dialog, and writes it to cdt1 and cdt2,
' which the rest of the method reads. It then lets the user pick headquarters from the districts
' that have targets in that range and passes the chosen district numbers to SK_TargetHQRReport.
' Finally, it pushes the parameters onto DispStack/DispRecord and returns both in a
' ListDictionary.
Partial Public Class PmsMGTReportNet4

    Public Function SK_TargetHQRReport_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, _
                                            ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, _
                                            ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' Any runtime error is skipped and execution continues with the next statement, so a
        ' failed query or grid call does not stop the function.
        On Error Resume Next
        Dim I As Object, errfl As Object
        Dim mlogstatus, mbackupstatus As Object
        Dim retval15 As Object
        Dim catg As String, pg, plval As Object
        Dim errlog As New clsPmsErrorLog

        Dim PmsConn As New ADODB.Connection

        PmsConn.Open(constring)
        ' Clears the target form's grid, label and title before the report fills them.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        Dim Y As String, mdt1, mdt2 As String, myrowmh As String, mcurrDate As Date
        Dim mLastyear1 As Date, billamt, billqty As Double, asondt As Date

        cdt1 = cddt1
        cdt2 = cddt2

        ' Without the universal report date, missing or default (12:00:00 AM) dates fall back to
        ' the company yearfrom/yearto, and the date dialog is always shown; with it, the dialog
        ' appears only when a date is missing.
        If UseReportDateUniv = False Then
            Dim rsyear As New ADODB.Recordset
            Y = "SELECT yearfrom, yearto,prefix From company"
            rsyear.Open(Y, PmsConn, ADODB.CursorTypeEnum.adOpenStatic)

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsyear.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsyear.Fields("yearto").Value
                cdt1.AddDays(1)

                mLastyear1 = rsyear.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rsyear.Close()

            ' A return value of 5 from the date dialog ends the function with the connection
            ' closed and no report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                PmsConn.Close()
                Exit Function
            End If
        Else

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                If Sk_CallDateDialog(constring, 0) = 5 Then
                    PmsConn.Close()
                    Exit Function
                End If
            End If
        End If

        ' Dates are formatted month-first for the #...# date literals in the query below.
        mdt1 = Format(cdt1, "MM/dd/yyyy")
        mdt2 = Format(cdt2, "MM/dd/yyyy")
        Dim fromdt As String, todt As String

        cddt1 = cdt1
        cddt2 = cdt2
        Dim mHQRCode, mHQRName, mstr1 As String
        Dim mstrlist As String, mSelct, mSortkey As String, Formheadingname As String


        ' Lists each district with at least one target month inside the range, sorted by name, for
        ' the selection form.
        Y = "Select Distinct District.Districtname As HQR,DISTRICT.DISTRICTNO" & _
            " From target,District Where target.Districtno = District.Districtno And target.targetmonth Between #" & mdt1 & "# And #" & mdt2 & "# Order By District.Districtname"

        mSelct = "HQtr Name,No"
        mstrlist = "3000,1000"
        mSortkey = "1,1"
        Formheadingname = " Select HQtr Wise Report"

        Sk_LoadCusparty(Y, 0, mSelct, mstrlist, mSortkey, 1, PmsConn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Formheadingname, "", "", False)

        ' Leaving through the reject option, or a grid holding only its header row, ends without a
        ' report.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            PmsConn.Close()
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            PmsConn.Close()
            Exit Function
        End If

        ' Rows ticked in column 1 add their column-3 district number; for example, ticking rows
        ' with numbers 4 and 7 gives mstr1 "4,7" and myrowmh 2.
        For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 1) = 1 Then
                If mstr1 = "" Then
                    mstr1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                Else
                    mstr1 = mstr1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                End If
                mHQRCode = mHQRCode + 1
                myrowmh = myrowmh + 1
            End If
        Next

        ' When nothing is ticked, every listed district is taken.
        If myrowmh = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If mstr1 = "" Then
                    mstr1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                Else
                    mstr1 = mstr1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                End If
                mHQRCode = mHQRCode + 1
                myrowmh = myrowmh + 1
            Next
        End If

        If mstr1 = "" Then
            MsgBox("HQtr Not Available...!!!")
            PmsConn.Close()
            Exit Function
        End If
        PmsConn.Close()

        ' Pushes a new entry: slot 0 names the report, and slots 1 to 9 hold the form, connection
        ' string, dates, category and selected districts passed to the report.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "TARGET DETAIL REPORT HQtr WISE|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = mdt1
        DispRecord(DispStack, 4) = mdt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = catg
        DispRecord(DispStack, 8) = mstr1
        DispRecord(DispStack, 9) = myrowmh


        Call SK_TargetHQRReport(myform, constring, mdt1, mdt2, cdt1, cdt2, catg, mstr1, myrowmh, LoginOperator, RptMenuPath, RptLegend)

        ' Returns the updated stack pointer under key "1" and the record array under key "2".
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        SK_TargetHQRReport_main = retval11

    End Function

End Class
