Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Head Qtr performance for the HQtr numbers in P_TPROD1 (3,7): under each HQtr one row per
    ''' month from cdt1 to cdt2 with target, primary sale, credit, net sale, deficit / surplus and
    ''' achievement, an HQtr total, and a grand total. P_RTYPE 1 reads sales, 2 transfer-outs, 3 both.
    ''' </summary>
    Public Sub SK_HQRPerformanceReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                   ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal p_d As Object, _
                   ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped and the next statement runs, so a failed query or grid call
        ' does not stop the report.
        On Error Resume Next
        Dim Errlog As New clsPmsErrorLog
        Dim mdbconn As New ADODB.Connection
        ' This one connection serves the district query and every SK_TgtSaleAmounts call, and is
        ' closed only after the grid is shown.
        mdbconn.Open(constring)
        Dim rs As ADODB.Recordset
        Dim prm As New List(Of Object), noValues As New List(Of Object)
        ' TAmt and GAmt each hold three elements (indices 0 to 2), matching the elements of amt
        ' that are summed below; GAmt is never reset, so it adds up across every HQtr.
        Dim amt() As Double, TAmt(2) As Double, GAmt(2) As Double
        Dim caldate1 As Date, caldate2 As Date
        Dim rw As Integer, tcnt As Integer, j As Integer, k As Integer

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| HEAD QTR PERFORMANCE ||"
        myform.Label3.Text = "Head Qtr Performance From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        SK_TgtSaleHeader(myform.MSHFlexGrid1, "HQtr / MONTH")

        ' The district numbers go into the IN list through AsmInListPlaceholders and prm rather
        ' than being joined into the SQL text.
        rs = AsmOpenStaticRecordset(mdbconn, "Select Districtname, Districtno From District Where Districtno In (" & AsmInListPlaceholders(P_TPROD1, prm) & ") Order By Districtname", prm)
        Do While Not rs.EOF
            rw = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = rw + 1
            myform.MSHFlexGrid1.set_TextMatrix(rw, 0, rs.Fields("Districtname").Value)
            myform.MSHFlexGrid1.Row = rw
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            ' A fresh array clears the HQtr total before its months are read.
            TAmt = New Double(2) {}
            tcnt = 0
            caldate1 = cdt1
            Do Until caldate1 > cdt2
                ' Day 0 of the next month is the last day of this month, so the first slice starts
                ' at cdt1 and later slices start on the 1st; for 15 Jan to 10 Mar the slices are
                ' 15-31 Jan, all of Feb, and 1-10 Mar, giving tcnt = 3.
                caldate2 = DateSerial(Year(caldate1), Month(caldate1) + 1, 0)
                If caldate2 > cdt2 Then caldate2 = cdt2
                amt = SK_TgtSaleAmounts(mdbconn, "District", rs.Fields("Districtno").Value, caldate1, caldate2, P_RTYPE, "", noValues, "")
                rw = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rw + 1
                SK_PutTgtSaleRow(myform.MSHFlexGrid1, rw, Format(caldate1, "MMM yy"), amt, 0)
                For k = 0 To 2
                    TAmt(k) = TAmt(k) + amt(k)
                    GAmt(k) = GAmt(k) + amt(k)
                Next
                tcnt = tcnt + 1
                caldate1 = caldate2.AddDays(1)
            Loop
            ' An HQtr with a single month gets no total row, since it would repeat that month.
            If tcnt > 1 Then
                rw = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rw + 1
                SK_PutTgtSaleRow(myform.MSHFlexGrid1, rw, "TOTAL : ", TAmt, 0)
                myform.MSHFlexGrid1.Row = rw
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellFontBold = True
            End If
            j = j + 1
            rs.MoveNext()
        Loop
        rs.Close()

        ' j counts HQtrs, so the grand total appears only when more than one was listed.
        If j > 1 Then
            ' Taking Rows + 1 leaves one blank row before the grand total.
            rw = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Rows = rw + 1
            SK_PutTgtSaleRow(myform.MSHFlexGrid1, rw, "GRAND TOTAL : ", GAmt, 0)
            myform.MSHFlexGrid1.Row = rw
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        End If
        ' The extra row lets FixedRows = 1 be set even when no data rows were added.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.Show()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        mdbconn.Close()
        GC.Collect()
    End Sub

End Class
