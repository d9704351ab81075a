' Drives an invoice-type and headquarters-wise party report. It works out the date range, either
' from the caller or from the company's year bounds and a date dialog. It then opens a selection
' dialog through Sk_LoadCusparty and turns that dialog's grids into a type code, a comma-separated
' code list and a grouping number. Those values are saved as a new entry on the caller's display
' stack and passed to SK_InvHQRPartyReport. Early exits close the connection and return Nothing; a
' finished run returns a ListDictionary holding the new stack height and the record array.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' DispStack is passed by value, so the caller only sees the new height through the returned
    ''' dictionary. DispRecord must already have room for row DispStack + 1 and columns 0 to 9.
    ''' </summary>
    Public Function SK_InvHQRPartyReport_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        On Error Resume Next

        Dim n As clsPmsErrorLog = New clsPmsErrorLog()

        Dim rsReport As New ADODB.Connection
        Dim sSql As String
        Dim mSumDest As String

        ' This one connection serves the company lookup and the selection dialog, and every exit
        ' path closes it.
        rsReport.Open(constring)
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0
        myform.Label3.Text = ""
        myform.Text = ""

        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim rsCom As New ADODB.Recordset
            sSql = "SELECT yearfrom, yearto,prefix From company"
            rsCom.Open(sSql, rsReport, ADODB.CursorTypeEnum.adOpenStatic)
            ' The dates count as missing when either one is not a date or equals the zero time
            ' value. In that case the company's yearfrom and yearto fill in the shared dates;
            ' otherwise the caller's dates are kept.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = CDate("12:00:00 AM") Or Not IsDate(Module1.cdt2) Or Module1.cdt2 = CDate("12:00:00 AM") Then
                Module1.cdt1 = rsCom.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)
                Module1.cdt2 = rsCom.Fields("yearto").Value
                Module1.cdt1.AddDays(1)
                Dim ndt As Date
                ndt = rsCom.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)
            Else
                Module1.cdt1 = cddt1
                Module1.cdt2 = cddt2
            End If
            rsCom.Close()
            Dim rvCDD As Object
            rvCDD = Sk_CallDateDialog(constring, 0)
            ' A dialog result of 5 stops the run after closing the connection, so the function
            ' returns Nothing.
            If rvCDD = 5 Then
                rsReport.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv set, the date dialog only opens when a date is missing;
            ' otherwise the shared dates go through unchanged.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = CDate("12:00:00 AM") Or Not IsDate(Module1.cdt2) Or Module1.cdt2 = CDate("12:00:00 AM") Then
                Dim rvCDD As Object
                rvCDD = Sk_CallDateDialog(constring, 0)
                If rvCDD = 5 Then
                    rsReport.Close()
                    Exit Function
                End If
            End If
        End If

        Dim format1 As String
        Dim format2 As String
        ' These month-first strings are what the report and the stored record receive. The Date
        ' values travel alongside them.
        format1 = Format(Module1.cdt1, "MM/dd/yyyy")
        format2 = Format(Module1.cdt2, "MM/dd/yyyy")

        cddt1 = Module1.cdt1
        cddt2 = Module1.cdt2

        Dim SubtitleData11 As String
        Dim Custsql As String
        Dim PartySql As String
        Dim ItemSql As String
        Dim PartyCondSQl As String
        Dim ItemCondSql As String
        Dim PartyParidi As String
        Dim CusParidi As String

        Dim rvcusparty As Object

        Dim ary_iocity_SK() As String
        Dim ary_parcode_SK() As String
        Dim citylist_sk As String
        Dim i As Integer
        Dim j_sk As Integer
        Dim p_sk As Integer
        Dim sumsk As Integer
        Dim sumcity As Integer
        Dim typecode As Integer
        Dim chkbr As Integer
        Dim sk_groupcode As String
        Dim sk_groupcode2 As Integer
        Dim sk_groupcode3 As String
        Dim sk_groupcode4 As String

        ' These literal strings and codes are handed to Sk_LoadCusparty unchanged. They configure
        ' the selection dialog whose grids are read after the call.
        sSql = "|SL|SALE, TRANSEROUT"
        Custsql = "select district.districtname,district.districtno from district order by district.districtname"
        PartySql = "SELECT TYPE"
        ItemSql = "HQtr NAME, HQtr NO"
        PartyCondSQl = "1"
        CusParidi = "5000,1000"
        PartyParidi = "3000"
        ItemCondSql = "1,1"
        SubtitleData11 = "Select Invoice Type / HQtr Wise Report"

        Call Sk_LoadCusparty(sSql, 1, PartySql, PartyParidi, PartyCondSQl, 1, rsReport, 0, "", "", Custsql, 0, ItemSql, CusParidi, ItemCondSql, 1, rsReport, "|SL|HQtr/PARTY/PRODUCT WISE,HQtr/PRODUCT WISE,PARTY/PRODUCT WISE", 1, PartySql, PartyParidi, PartyCondSQl, 2, rsReport, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, SubtitleData11, "", "", False)

        ' When the reject box is ticked, only the connection is closed and control falls to the
        ' end, returning Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            rsReport.Close()
        Else

            p_sk = SK_FrmCusparty.MSHFlexGrid2.Rows
            ' The arrays are sized by the row count so index j_sk up to Rows - 1 fits. Index 0
            ' stays unused because row 0 is the header.
            ReDim ary_parcode_SK(p_sk)
            ReDim ary_iocity_SK(p_sk)

            ' The type code is 3 when the first two rows are both flagged 1 or both 0. It is 1
            ' when only row 1 is flagged and 2 when only row 2 is flagged.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                typecode = 3
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    typecode = 1
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                        typecode = 2
                    End If
                End If

            End If

            chkbr = 0
            ' A single row means only the header exists, so there is nothing to report.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                rsReport.Close()
                Exit Function
            End If

            ' Codes from column 3 of rows ticked in column 1 are joined with commas. For example,
            ' ticked rows holding 12 and 17 give "12,17".
            For j_sk = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j_sk, 1) = 1 Then
                    ary_parcode_SK(j_sk) = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j_sk, 3)
                    ary_iocity_SK(j_sk) = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j_sk, 2)
                    If sk_groupcode = "" Then
                        sk_groupcode = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j_sk, 3)
                    Else
                        sk_groupcode = sk_groupcode & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j_sk, 3)
                    End If
                    sumcity = sumcity + 1
                    chkbr = chkbr + 1
                End If
            Next j_sk
            ' When no row is ticked, every row's code is taken instead, so an untouched list means
            ' all.
            If chkbr = 0 Then
                For j_sk = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    ary_parcode_SK(j_sk) = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j_sk, 3)
                    ary_iocity_SK(j_sk) = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j_sk, 2)
                    If sk_groupcode = "" Then
                        sk_groupcode = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j_sk, 3)
                    Else
                        sk_groupcode = sk_groupcode & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j_sk, 3)
                    End If
                    sumcity = sumcity + 1
                Next j_sk
            End If
            ' The first of the three grouping rows flagged 1 wins. If none is flagged,
            ' sk_groupcode2 stays 0.
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                sk_groupcode2 = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                    sk_groupcode2 = 2
                Else
                    If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
                        sk_groupcode2 = 3
                    End If
                End If
            End If
            ' An empty code list can only arise from blank column 3 values, and it ends the run
            ' without a report.
            If sk_groupcode = "" Then
                rsReport.Close()
                Exit Function
            End If
            ' The connection is closed before the report runs; the report receives constring and
            ' opens its own access.
            rsReport.Close()
            DispStack = DispStack + 1
            ' Slot 0 holds the title tag. Slots 1 to 9 hold the form, the connection string, both
            ' date forms and the three selection values, so the entry can be run again later.
            DispRecord(DispStack, 0) = "Monthly Past Budget Analysis Of HQtr|PMS|" & 5

            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = format1
            DispRecord(DispStack, 4) = format2
            DispRecord(DispStack, 5) = CStr(Module1.cdt1)
            DispRecord(DispStack, 6) = CStr(Module1.cdt2)
            DispRecord(DispStack, 7) = CStr(typecode)
            DispRecord(DispStack, 8) = sk_groupcode
            DispRecord(DispStack, 9) = CStr(sk_groupcode2)

            SK_InvHQRPartyReport(myform, constring, format1, format2, Module1.cdt1, Module1.cdt2, typecode, sk_groupcode, sk_groupcode2, LoginOperator, RptMenuPath, RptLegend, 0)

            ' Key "1" carries the updated stack height and key "2" the record array, because
            ' DispStack was passed by value.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If

    End Function
End Class
