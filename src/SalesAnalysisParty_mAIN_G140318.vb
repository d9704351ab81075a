' Collects a date range and a comma-separated list of selected district rows, then passes them to
' SalesAnalysisParty_G140318 to build the report. The dates come from the caller. When
' UseReportDateUniv is False and either date is unset, the company table's yearfrom and yearto
' fill them in before Sk_CallDateDialog runs. After Sk_LoadCusparty is given the district query,
' the ticked rows of SK_FrmCusparty.MSHFlexGrid1 are read back. Before the report call, an entry
' is pushed at the incremented DispStack, so DispRecord must have room for that row and eight
' columns.
Imports MSForms
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports ADODB
Imports PmsPubModulenet4.PmsModulenet4
Imports RallaBexLanreVan

Partial Public Class PmsMGTReportNet4
#Disable Warning IDE1006 ' Naming Styles
    Public Sub SalesAnalysisParty_mAIN_G140318(myform As Object, constring As String, UseReportDateUniv As Boolean, cddt1 As Date, cddt2 As Date,
                                     ByRef DispStack As Integer, DispRecord(,) As Object, LoginOperator As String, Optional RptMenuPath As String = "",
                                     Optional RptLegend As String = "", Optional letterformat As Integer = 0)
#Enable Warning IDE1006 ' Naming Styles
        ' Errors are ignored, so a failed open or query lets the method continue with whatever
        ' values cdt1 and cdt2 already hold.
        On Error Resume Next

        Dim dt1, dt2 As Object, lastyear As Date
        Dim cnn As ADODB.Connection
        cnn = New ADODB.Connection
        ADOStrcnn = constring
        cnn.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2
        ' When False, the company year fills in unset dates and the date dialog always runs; when
        ' True, the dialog runs only if a date is unset.
        If UseReportDateUniv = False Then
            Dim rst1 As ADODB.Recordset
            Dim cmd1 As Object
            rst1 = New ADODB.Recordset
            cmd1 = "SELECT yearfrom, yearto,prefix From company"
            rst1.Open(cmd1, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date counts as unset when it is not a date or equals midnight, the value of an
            ' empty Date.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = rst1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rst1.Fields("yearto").Value
                cdt1.AddDays(1)
                lastyear = rst1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rst1.Close()
            Sk_CallDateDialog(constring, 0)
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                Sk_CallDateDialog(constring, 0)
            End If
        End If
        ' dt1 and dt2 are month-first strings, for example 1 April 2024 becomes "04/01/2024",
        ' while cdt1 and cdt2 keep the Date values; the report receives both pairs.
        dt1 = Format(cdt1, "MM/dd/yyyy") 'DATE in H-P format for comparison
        dt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim cmstr, vartitle, varlength, vardefault As Object
        cmstr = "select district.districtname,district.districtno from district order by district.districtname"
        vartitle = "SELECT HEAD QTR, HEAD QTR NO"
        varlength = "1,1"
        vardefault = "5000,1000"
        Sk_LoadCusparty(cmstr, 0, vartitle, vardefault, varlength, 1, cnn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' A ticked reject box on the selection form ends the method, with the connection closed
        ' first.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then cnn.Close() : Exit Sub
        Dim nn, mm, pp, partyy As Object
        mm = 0
        ' Row 0 is the header, so a grid with one row holds no districts.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cnn.Close() : Exit Sub             'Quit if user hits <CANCEL>
        ' A row counts as ticked when its column 1 is 1, and its column 3 text is appended; ticked
        ' rows reading 12 and 15 give "12,15".
        For nn = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(nn, 1) = 1 Then
                If partyy = "" Then
                    partyy = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(nn, 3)
                Else
                    partyy = partyy & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(nn, 3)
                End If
                pp = pp + 1
                mm = mm + 1
            End If
        Next nn
        ' With nothing ticked, every loaded row is included, so an empty selection means all rows.
        If mm = 0 Then
            For nn = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If partyy = "" Then
                    partyy = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(nn, 3)
                Else
                    partyy = partyy & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(nn, 3)
                End If
                pp = pp + 1
            Next nn
        End If

        cnn.Close()
        If partyy = "" Then Exit Sub

        ' The entry stores the title, form, connection string, both date formats and the party
        ' list in columns 0 to 7.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Sales Analysis For Head Quarter"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(dt1)
        DispRecord(DispStack, 4) = CStr(dt2)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(partyy)

        SalesAnalysisParty_G140318(myform, constring, dt1, dt2, cdt1, cdt2, partyy, LoginOperator, RptMenuPath, RptLegend, letterformat)

        Exit Sub

Em:     MsgBox(Err.Description & " " & Err.Number)
        Resume Next
    End Sub
End Class
