' Fills the form's MSHFlexGrid with a list of MSR records and their ASM names, ending in a yellow
' total row. A recordset over the msr table only sizes the grid, then a left join to asm, ordered
' by msrno, fills it with one row per record. When letterformat is 0, pmsSetProcess,
' pmsProcessStatus and pmsCloseProcess drive a progress indicator that can cancel the run. The
' view is then logged and the form is shown, or hidden for a nonzero letterformat.
Imports System.Drawing

Partial Public Class PmsMGTReportNet4
    Sub MSRList(ByVal myform As Object, ByVal constring As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the routine carries on with the next one.
        On Error Resume Next
        Dim colcount, process, position, statusText, status
        Dim myerrlog As New clsPmsErrorLog()
        Dim Conn As New ADODB.Connection
        Conn.Open(constring)
        Dim MSRRs, PmsSMRRs As New ADODB.Recordset
        Dim i As Integer
        Dim clm(10) As String
        Dim processmsg As String
        Dim totalrows, ProcessCount As Long

        colcount = 1
        clm(colcount) = "NO"
        colcount = colcount + 1
        clm(colcount) = "MSR NAME"
        colcount = colcount + 1
        clm(colcount) = "ASM NAME"

        process = "select * from msr"
        ' Cursor type 3 is a static cursor, so RecordCount gives the real row count; the three
        ' extra rows hold the header, a blank spacer and the total.
        PmsSMRRs.Open(process, Conn, 3)
        myform.MSHFlexGrid1.Rows = PmsSMRRs.RecordCount + 3

        ' colcount is 3 here, so columns 0 to 2 get their headers from clm(1) to clm(3).
        myform.MSHFlexGrid1.set_Cols(colcount)
        myform.MSHFlexGrid1.Fixedrows = 1
        For i = 1 To colcount
            myform.MSHFlexGrid1.Col = i - 1
            myform.MSHFlexGrid1.Row = 0
            myform.MSHFlexGrid1.Text = clm(i)
        Next
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 2500)
        myform.MSHFlexGrid1.set_ColWidth(2, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "List Of The MSR"
        myform.Label3.Text = "List Of The MSR"

        process = "select msr.* ,asm.asmname from (msr left join asm on asm.asmno= msr.asmno) order by msr.msrno"

        MSRRs.Open(process, Conn, 3)
        i = 1
        If MSRRs.RecordCount > 0 Then MSRRs.MoveFirst()
        totalrows = MSRRs.RecordCount
        While MSRRs.EOF = False
            If letterformat = 0 Then
                position = MSRRs.AbsolutePosition
                ProcessCount = position
                statusText = "List Of The MSR"
                ' The first record starts the indicator and keeps its handle in status; each later
                ' record polls it, and a True reply closes everything and ends the report.
                If Val(ProcessCount) = 1 Then
                    status = pmsSetProcess("Please Wait !!! Preparing Report.....", statusText)
                Else
                    If pmsProcessStatus(status, "") = True Then
                        MSRRs.Close()
                        PmsSMRRs.Close()
                        Conn.Close()
                        Exit Sub
                    End If
                End If
                processmsg = "Gathering Information....."
            End If
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, MSRRs.Fields("msrno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, MSRRs.Fields("msrname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 2, MSRRs.Fields("asmname").Value)

            i = i + 1
            MSRRs.MoveNext()
        End While
        ' Leaves a blank spacer row: with 5 records the loop ends at i = 6, so the total goes in
        ' row 7 and shows 7 - 2 = 5.
        i = i + 1
        myform.MSHFlexGrid1.row = i
        myform.MSHFlexGrid1.col = 0
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL : ")
        myform.MSHFlexGrid1.row = i
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 1, i - 2)
        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
        i = i + 1

        ' Only the first 200 characters of the caption are logged.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        pmsCloseProcess(status)
        MSRRs.Close()
        PmsSMRRs.Close()
        Conn.Close()
    End Sub
End Class
