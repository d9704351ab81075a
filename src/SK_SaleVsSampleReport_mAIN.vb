' Builds a headquarters-wise sale versus sample report. It settles the report date range, lets the
' user pick districts from those with sales or samples in that range, then passes the dates and
' the chosen district numbers to SK_SaleVsSampleReport. The range is held in the class fields cdt1
' and cdt2, which later steps read after the date dialog. Each successful run pushes a retrieval
' record onto DispRecord and returns the new stack depth and the array in a ListDictionary. Every
' early exit returns Nothing.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Compatibility
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports VBRUN

Partial Public Class PmsMGTReportNet4


    Function SK_SaleVsSampleReport_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' Any runtime error is skipped and execution goes on with the next line, so a failed open
        ' or query does not stop the function.
        On Error Resume Next

        Dim x As String
        Dim ctr As Object

        Dim PmsErrorLog As clsPmsErrorLog = New clsPmsErrorLog()

        Dim gconCompany As New ADODB.Connection

        gconCompany.Open(constring)



        cdt1 = cddt1
        cdt2 = cddt2


        Dim fdate, tdate As String
        Dim cdate1 As Date
        ' When the universal report date is off, the company table's year bounds fill the range if
        ' either passed date is missing or is only a midnight time value.
        If Not UseReportDateUniv Then


            Dim gReportdate As New ADODB.Recordset

            x = "SELECT yearfrom, yearto,prefix From company"
            gReportdate.Open(x, gconCompany, ADODB.CursorTypeEnum.adOpenStatic, , ADODB.CommandTypeEnum.adOptionUnspecified)
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = CDate(gReportdate.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(gReportdate.Fields("yearto").Value)
                cdt1.AddDays(1)
                cdate1 = CDate(gReportdate.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            gReportdate.Close()
            ' A return of 5 from the date dialog ends the run with the connection closed and no
            ' report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                gconCompany.Close()
                Exit Function
            End If

        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    gconCompany.Close()
                    Exit Function
                End If
            End If

        End If


        ' Dates are written month first and wrapped in # in the SQL below, the date literal form
        ' these queries use.
        fdate = Format(cdt1, "MM/dd/yyyy")
        tdate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            Exit Function
        End If

        Dim sql As String
        Dim srNo As Integer
        Dim SQL1, ColHead, ColWidth, ColAlign As String
        Dim sql2 As String
        Dim cnt As Integer
        Dim tHead As String

        ' The first query finds the districts of parties with saleable product sales in range. The
        ' second finds the districts named as headquarters on sample invoices in range. UNION
        ' drops the districts that both queries return.
        SQL1 = "SELECT DISTINCT District.Districtname AS HQR, district.districtno FROM (((district RIGHT JOIN party ON party.partydistrict=district.districtno) RIGHT JOIN sale ON sale.pcode=party.pcode) RIGHT JOIN saledetail ON saledetail.invno=sale.invno) RIGHT JOIN product ON product.pno1=saledetail.pno1 WHERE product.saleable=TRUE  AND product.saleableno>0 AND SALE.INVDATE between # " & fdate & "# and # " & tdate & "# "
        sql2 = "Select Distinct District.Districtname As HQR,district.districtno From ((District RIGHT JOIN [sample] ON [sample].headqtr=district.districtno)RIGHT JOIN sampledetail ON [sample].invno=sampledetail.invno)RIGHT JOIN product ON product.saleableno=sampledetail.pno1 WHERE [sample].INVDATE between # " & fdate & "# and # " & tdate & "# And Product.saleable = true"
        x = SQL1 & " UNION " & sql2 & " ORDER BY HQR "
        ColHead = "SELECT HQtr NAME, NO"
        ColAlign = "1,1"
        ColWidth = "3000,2000"
        tHead = "Select HQtr Wise Report"
        Call Sk_LoadCusparty(x, 0, ColHead, ColWidth, ColAlign, 1, gconCompany, 0, "", "Use Conversion Factor", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, tHead, "", "", False)


        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            gconCompany.Close()
            Exit Function
        Else
            cnt = 0
            ' A grid with only its header row means no district matched, so there is nothing to
            ' report.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                gconCompany.Close()
                Exit Function
            End If
            ' Column 3 values of rows whose column 1 reads 1 are joined with commas, so rows
            ' holding 4 and 9 give "4,9".
            For ctr = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr, 1) = 1 Then

                    If sql = "" Then
                        sql = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr, 3)
                    Else
                        sql = sql & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr, 3)
                    End If
                    cnt = cnt + 1
                    srNo = srNo + 1
                End If
            Next

            ' If no row was marked, every row is taken and the report covers all listed districts.
            If cnt = 0 Then
                For ctr = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If sql = "" Then
                        sql = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr, 3)
                    Else
                        sql = sql & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr, 3)
                    End If
                    srNo = srNo + 1
                Next
            End If

            If sql = "" Then
                MsgBox("No data...")
                SK_FrmCusparty.Close()
                gconCompany.Close()
            Else

                SK_FrmCusparty.Close()
                gconCompany.Close()

                '''''''''''Save Retrieval ''''''

                DispStack = DispStack + 1
                ' DispStack was just incremented, and slots 0 to 7 of that row store the title,
                ' form, connection string, both date forms and the district list so this report
                ' can be rebuilt later.
                DispRecord(DispStack, 0) = "SALE VS SAMPLE REPORT HQtr WISE|PMS|" & 5
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = fdate
                DispRecord(DispStack, 4) = tdate
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = sql

                SK_SaleVsSampleReport(myform, constring, fdate, tdate, cdt1, cdt2, sql, LoginOperator, RptMenuPath, RptLegend, 0)

                ' DispStack is passed by value, so the caller sees its new depth only through key
                ' "1" of this dictionary. Key "2" carries the updated array.
                retval11 = New System.Collections.Specialized.ListDictionary
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                Return retval11
            End If

        End If
        Exit Function

    End Function

End Class
