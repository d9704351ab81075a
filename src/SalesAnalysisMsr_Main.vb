' Asks the user for a date range, a sale type, a set of MSRs and a gross-sale basis, then runs the
' monthly MSR-wise sales report with those choices. Control moves in a fixed order: open an ADO
' connection, settle the dates, fill and show the SK_FrmCusparty selection form, read its three
' grids and its percentage box, close the connection, push the parameters onto the display stack,
' and call SalesAnalysisMsr. cdt1, cdt2 and retval11 are not declared locally, so they are
' class-level values shared with other members.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.SqlClient
Imports System.Collections.Specialized
Imports System.String
Imports System.DateTime
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports ADODB
Partial Public Class PmsMGTReportNet4

#Region "R_2_Sales Analysis Monthly Msr Gross"
    ''' <summary>
    ''' Every early exit returns Nothing, so callers must allow for that instead of a dictionary.
    ''' DispStack is passed ByVal, so the caller only gets its new value through the returned
    ''' dictionary.
    ''' </summary>
    Public Function SalesAnalysisMsr_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' With this in effect, a failing step such as an empty company table does not stop the
        ' function, and later values may keep their defaults.
        On Error Resume Next
        Dim j As Object
        Dim Pc As New clsPmsErrorLog


        Dim adoconnection As New ADODB.Connection()
        adoconnection.Open(constring)

        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)

        myform.Label3.Text = ""
        myform.Text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        Dim cdt11 As Date
        If UseReportDateUniv = False Then
            Dim adorscompany As New ADODB.Recordset
            Dim companyquery As String
            companyquery = "SELECT yearfrom, yearto,prefix From company"
            adorscompany.Open(companyquery, adoconnection, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date left at its default compares equal to this midnight value, so unset dates
            ' fall back to the company year widened by one day each side. For example, a yearfrom
            ' of 04/01 gives a cdt1 of 03/31.
            If (Not IsDate((cdt1))) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2)) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = CDate(adorscompany.Fields("yearfrom").Value).AddDays(-1)
                cdt2 = CDate(adorscompany.Fields("yearto").Value).AddDays(1)
                cdt11 = CDate(adorscompany.Fields("yearfrom").Value).AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            adorscompany.Close()
            ' The date dialog still opens here even when dates were supplied, and a return of 5
            ' ends the function with nothing run.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                adoconnection.Close()
                Exit Function
            End If
        Else
            If (Not IsDate((cdt1))) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2)) Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    adoconnection.Close()
                    Exit Function
                End If
            End If
        End If

        ' These MM/dd/yyyy strings go to the report and onto the stack. Reassigning cddt1 and
        ' cddt2 changes only the local ByVal copies.
        Dim cdt1Format As String = Format((cdt1), "MM/dd/yyyy")
        Dim cdt2Format As String = Format((cdt2), "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Dim reportlessdis As Integer
        Dim PartyString, PartyTitle, PartyCriteria, PartyType, PartyWidth As String
        Dim SaleName, SaleWidth, SaleStringWidth, SaleString As String
        Dim GrossSaleType, GrossSaleWidth, GrossSaleStringWidth, GrossSaleString As String

        ' The code below reads rows 1 and 2 of the first grid as the SALE and TRANSFEROUT choices,
        ' in this order.
        SaleName = "|SL|SALE,TRANSFEROUT"
        SaleWidth = "1"
        SaleStringWidth = "3000"
        SaleString = "SELECT SALE TYPE"

        PartyString = "SELECT ASMname,ASMno from ASM ORDER BY ASMname"
        PartyTitle = "MSR NAME,NO"
        PartyCriteria = "3000,1000"
        PartyType = SaleWidth

        GrossSaleType = "|SL|ON GROSS,ON SALE,ON SALE-DIS"
        GrossSaleWidth = "1"
        GrossSaleStringWidth = "3000"
        GrossSaleString = "SELECT TYPE"


        'for giving less for sales figure

        Dim rslessdis As New ADODB.Recordset
        Dim salessqri As String
        salessqri = "select reportlessdis from parameter"
        rslessdis.Open(salessqri, adoconnection, ADODB.CursorTypeEnum.adOpenStatic)
        ' Fills the percentage box with the stored default, for example 5 shows as 5.00, and the
        ' user may edit it.
        SK_FrmCusparty.Text1.Text = Format(rslessdis.Fields("reportlessdis").Value, "########0.00#")

        'use for captions
        Dim SQTTITLE As String

        SQTTITLE = "Select Invoice Type / MSR Wise Report"
        Sk_LoadCusparty(SaleName, 1, SaleString, SaleStringWidth, SaleWidth, 1, adoconnection, 0, "% Less For Sales Figure", "", PartyString, 0, PartyTitle, PartyCriteria, PartyType, 1, adoconnection, GrossSaleType, 1, GrossSaleString, GrossSaleStringWidth, GrossSaleWidth, 2, adoconnection, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, SQTTITLE, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            adoconnection.Close()
            Exit Function
        End If


        Dim selection, selection1 As Integer
        Dim cnt As Integer
        ' And binds tighter than Or, so both rows checked or both unchecked gives 3. Any other mix
        ' falls to the Else chain, which picks 1 or 2.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
            selection = 3 '3 if both are selected
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                selection = 1 '1 if sale is selected
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    selection = 2 '2 if only transferout is selected
                End If
            End If
        End If

        'getting msr as per selection by user

        Dim crmt As String

        'asm selection
        cnt = 0
        ' A grid with only its header row lists no MSRs, so there is nothing to report.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            adoconnection.Close()
            Exit Function
        Else
            ' Joins column 3 of the checked rows with commas, so checked rows holding 4 and 7 give
            ' "4,7".
            For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 1) = 1 Then
                    If crmt = "" Then
                        crmt = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                    Else
                        crmt = crmt & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                    End If
                    selection1 = selection1 + 1
                    cnt = cnt + 1
                End If
            Next j
        End If
        ' When no MSR is checked, every row is included instead.
        If cnt = 0 Then
            For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If crmt = "" Then
                    crmt = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                Else
                    crmt = crmt & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                End If
                selection1 = selection1 + 1
            Next j
        End If
        'grosssaletype selection
        Dim grosssaletypeselection As String = 0 'for scenario 1
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
            grosssaletypeselection = 1
        Else
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                grosssaletypeselection = 2
            Else
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
                    grosssaletypeselection = 3
                End If
            End If
        End If
        Dim topage As Integer

        ' Val reads the edited text, and the Integer assignment rounds it, so 2.50 becomes 2 under
        ' banker's rounding.
        reportlessdis = Val(SK_FrmCusparty.Text1.Text)
        topage = 1
        ' topage ends up holding the percentage, and the 1 set just before is overwritten.
        topage = reportlessdis

        adoconnection.Close()

        ' Each call adds one row, and columns 0 to 10 hold everything needed to run the report
        ' again. The array is a reference, so the caller's DispRecord sees these writes.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Monthly Msr Wise Product Wise Sale Report|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdt1Format
        DispRecord(DispStack, 4) = cdt2Format
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(selection)
        DispRecord(DispStack, 8) = crmt
        DispRecord(DispStack, 9) = grosssaletypeselection
        DispRecord(DispStack, 10) = CStr(topage)

        SalesAnalysisMsr(myform, constring, cdt1Format, cdt2Format, cdt1, cdt2, selection, crmt, grosssaletypeselection, topage, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' Keys "1" and "2" carry the incremented stack index and the record array back to the
        ' caller.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack) 'dispstack
        retval11.Add("2", DispRecord) 'disprecord
        Return retval11

    End Function
#End Region

End Class
