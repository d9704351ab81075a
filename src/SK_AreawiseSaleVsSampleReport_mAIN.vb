' Builds the input for an area-wise sale versus sample report and then runs it. It settles the
' report period into the shared cdt1 and cdt2, turns that period into month labels, and lists in a
' selection grid every area with a sale or a sample in those months. The chosen areas become a
' quoted list that is passed with the period to SK_AreawiseSaleVsSampleReport. The same values are
' pushed onto DispRecord, and the caller gets the stack position and records back in a
' ListDictionary; each early exit returns Nothing instead.
Imports VB = Microsoft.VisualBasic
Imports VBX = Microsoft.VisualBasic.Compatibility
Imports PmsMGTReportNet4.Module1
Partial Public Class PmsMGTReportNet4
    Public Function SK_AreawiseSaleVsSampleReport_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any runtime error is skipped and execution goes on at the next line, so a failed query
        ' or grid read leaves empty values rather than raising an exception.
        On Error Resume Next
        Dim PmsError As New clsPmsErrorLog
        Dim ADOCONN As New ADODB.Connection
        Dim TodayDate As Date
        Dim cnt As Double
        Dim N As Integer
        Dim TempDate As String
        Dim x, GlobalCaption, ColAlign, ColWidth As String
        Dim Mdate1, Mdate2 As Object
        Dim CustPartys As String
        Dim PartyCount As Integer = 0
        Dim CompanyREC As ADODB.Recordset
        ADOStrcnn = constring
        ADOCONN.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            CompanyREC = New ADODB.Recordset
            x = "SELECT yearfrom, yearto,prefix From company"
            CompanyREC.Open(x, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date holding no day and only midnight compares equal to "12:00:00 AM", so an unset
            ' date is also treated as missing and the company year range is used.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = CompanyREC.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = CompanyREC.Fields("yearto").Value
                cdt1.AddDays(1)
                TodayDate = CompanyREC.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            CompanyREC.Close()
            ' In this branch the date dialog is shown whatever dates were passed; a result of 5
            ' closes the connection and ends the function.
            If Sk_CallDateDialog(constring, 0) = 5 Then ADOCONN.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then ADOCONN.Close() : Exit Function
            End If
        End If
        Mdate1 = Format(cdt1, "MM/dd/yyyy")
        Mdate2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2
        Dim ldate12 As Date, ldate13 As Date

        ' This first pass counts the months the period touches, starting at day 1 of cdt1's month
        ' so a partial first month still counts; mid-January to early March loops for January,
        ' February and March and leaves cnt at 3.
        ldate12 = DateSerial(Year(cdt1), Month(cdt1), 1)
        ldate13 = cdt2
        Do While ldate12 <= ldate13 ' Streching Expression.
            ldate12 = DateAdd("m", 1, ldate12)
            cnt = cnt + 1
        Loop
        ' cnt - 1 is the upper bound, so the array has exactly cnt slots, one for each month
        ' counted above.
        Dim Datearray(cnt - 1) As String
        N = 0
        ldate12 = DateSerial(Year(cdt1), Month(cdt1), 1)
        ldate13 = cdt2
        ' This pass repeats the same walk, filling Datearray with labels such as "Jan yy" and
        ' building TempDate as a comma list of quoted "MMMyy" values for an SQL IN clause.
        Do While ldate12 <= ldate13 ' Streching Expression.
            Datearray(N) = Format(ldate12, "MMM yy")
            If TempDate = "" Then
                TempDate = "'" & Format(ldate12, "MMMyy") & "'"
            Else
                TempDate = TempDate & "," & "'" & Format(ldate12, "MMMyy") & "'"
            End If
            N = N + 1
            ldate12 = DateAdd("m", 1, ldate12)
        Loop
        Dim SqlStr, SqlStr1 As String
        ' Sales reach an area through the party's district and samples through their headquarters
        ' district; both queries format the invoice date to the same MMMyy text used in TempDate.
        SqlStr1 = "Select Distinct Area.Areaname As Area From District,Sale,Party,Area " & _
                  "Where Sale.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno " & _
                  "And District.Areano = Area.Areano  And Format(Sale.Invdate,'MMMyy') In (" & TempDate & ")"
        SqlStr = "Select Distinct Area.Areaname As Area From District,Sample,Area " & _
                 "Where Sample.headqtr = District.Districtno And District.Areano = Area.Areano " & _
                 "And Format(Sample.Invdate,'MMMyy') In (" & TempDate & ")"
        ' UNION drops duplicates, so an area with both sales and samples appears once.
        x = SqlStr1 & " Union " & SqlStr & " Order By Area"
        GlobalCaption = "SELECT AREA NAME, NO" 'preferred Sorting is Area
        ColWidth = "1,1" : ColAlign = "3000,2000"
        Sk_LoadCusparty(x, 0, GlobalCaption, ColAlign, ColWidth, 1, ADOCONN, 0, "", "Use Conversion Factor", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        Dim ii As Integer
        ' Rejecting the selection jumps to the label and returns without a result.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            ADOCONN.Close()
            GoTo label
        End If
        Dim xCheckAny As Integer = 0
        ' A grid with only its header row means no area matched the period.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then ADOCONN.Close() : Exit Function
        For ii = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' Column 1 holds 1 for a ticked row and column 2 holds the area name; single quotes
            ' are doubled so the name stays a valid SQL literal.
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ii, 1)) = 1 Then
                If CustPartys = "" Then
                    CustPartys = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ii, 2), "'", "''") & "'"
                Else
                    CustPartys = CustPartys & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ii, 2), "'", "''") & "'"
                End If
                PartyCount = PartyCount + 1
                xCheckAny += 1
            End If
        Next ' ii

        ' When nothing is ticked, every listed area is taken.
        If xCheckAny = 0 Then
            For ii = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If CustPartys = "" Then
                    CustPartys = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ii, 2), "'", "''") & "'"
                Else
                    CustPartys = CustPartys & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ii, 2), "'", "''") & "'"
                End If
                PartyCount = PartyCount + 1
            Next ' ii
        End If

        Dim CustPartysForQuery As Double
        If SK_FrmCusparty.Check1.Checked = True Then
            CustPartysForQuery = 1
        Else
            CustPartysForQuery = 0
        End If
        If CustPartys = "" Then ADOCONN.Close() : Exit Function
        ADOCONN.Close()
        SK_FrmCusparty.Close()
        If ADOCONN.State = 1 Then ADOCONN.Close()
        ' DispStack is passed by value, so the raised position reaches the caller only through the
        ' returned dictionary; slots 0 to 11 record the title and every argument needed to run the
        ' report again.
        DispStack += 1
        DispRecord(DispStack, 0) = "SALE VS SAMPLE REPORT AREA WISE" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(Mdate1)
        DispRecord(DispStack, 4) = CStr(Mdate2)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CustPartys
        DispRecord(DispStack, 8) = TempDate
        DispRecord(DispStack, 9) = CStr(CustPartysForQuery)
        DispRecord(DispStack, 10) = Datearray
        DispRecord(DispStack, 11) = CStr(cnt)
        ' The last argument is fixed at 0 here, whatever letterformat was passed.
        SK_AreawiseSaleVsSampleReport(myform, constring, Mdate1, Mdate2, cdt1, cdt2, CustPartys, TempDate, CustPartysForQuery, Datearray, cnt, LoginOperator, RptMenuPath, RptLegend, 0)
        ' retval11 is not declared in this function; key "1" holds the new stack position and key
        ' "2" the record array.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
label:  Exit Function

    End Function

End Class
