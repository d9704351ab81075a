' Lists every rsm record with its dsm name in the form's grid, ordered by dsm number, then adds a
' highlighted total row and writes a user log entry. A first query on rsm alone sizes the grid,
' and a second query with a left join supplies the row values. When letterformat is 0, a progress
' control is started on the first record and checked on each later one. If that check returns
' True, the recordsets and connection are closed and the report ends early.
Imports ADODB
Imports System.Math
Partial Public Class PmsMGTReportNet4

    Public Sub RSMList(ByVal myform As Object, ByVal constring As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so a failed grid call
        ' leaves the report partly filled rather than stopping it; a failed open ends the report.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim acccn As New Connection
        acccn.Open(constring)
        If acccn.State <> ObjectStateEnum.adStateOpen Then
            Exit Sub
        End If
        Dim accrs As New Recordset
        Dim accrstemp As New Recordset
        Dim sqlstn
        Dim arycols(10) As String
        Dim processcntrl As Object
        Dim i As Object
        Dim Isect As Object
        Dim curpos As Object
        Dim rowct As Integer
        Dim processmsg As String
        Dim rocnt As Long
        Dim cnt As Long

        ' Headers start at index 1, so i ends at 3 after "DSM NAME". That value is also the column
        ' count passed to set_Cols.
        i = 1
        arycols(i) = "NO" : i = i + 1  'He(0)
        arycols(i) = "RSM NAME" : i = i + 1 'He(1)
        arycols(i) = "DSM NAME" 'He(2)
        
        sqlstn = "select * from rsm "
        accrstemp.Open(sqlstn, acccn, CursorTypeEnum.adOpenStatic)
        ' Allows for the header row, one row per record, a blank spacer and the total row. With 5
        ' records there are 8 rows: header 0, data 1-5, blank 6, total 7.
        myform.MSHFlexGrid1.Rows = accrstemp.RecordCount + 3
        myform.MSHFlexGrid1.set_Cols(i)
        myform.MSHFlexGrid1.Fixedrows = 1
        ' Copies arycols(1..3) into header row 0, columns 0..2.
        For rowct = 1 To i
            myform.MSHFlexGrid1.Col = rowct - 1
            myform.MSHFlexGrid1.Row = 0
            myform.MSHFlexGrid1.Text = arycols(rowct)
        Next rowct
        myform.MSHFlexGrid1.set_ColWidth(0, 1000) 'gRSMno
        myform.MSHFlexGrid1.set_ColWidth(1, 2500) 'gRSMName
        myform.MSHFlexGrid1.set_ColWidth(2, 2500) 'gdsmname
       
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
      
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "List Of The RSM"
        myform.Label3.Text = "List Of The RSM"
        sqlstn = "select rsm.*, dsm.dsmname  from (rsm  left join dsm on dsm.dsmno = rsm.dsmno) order by rsm.dsmno"
       
        accrs.Open(sqlstn, acccn, CursorTypeEnum.adOpenStatic)
        rowct = 1

        ' The static cursor gives the RecordCount and AbsolutePosition values that the sizing and
        ' progress logic rely on.
        If accrs.RecordCount > 0 Then accrs.MoveFirst()
        rocnt = accrs.RecordCount
        Do While Not accrs.EOF
            If letterformat = 0 Then
                curpos = (accrs.AbsolutePosition)
                cnt = curpos
                Isect = ("List Of The RSM")
                ' Position 1 is the first record, so the progress control is created once before
                ' any status checks.
                If Val(cnt) = 1 Then
                    processcntrl = pmsSetProcess("Please Wait !!! Preparing Report.....", Isect)
                Else
                    If pmsProcessStatus(processcntrl, "") Then
                        accrs.Close()
                        accrstemp.Close()
                        acccn.Close()
                        Exit Sub
                    End If
                End If
                processmsg = "Gathering Information....."
            End If

            myform.MSHFlexGrid1.set_TextMatrix(rowct, 0, accrs.Fields("rsmno").value)
            myform.MSHFlexGrid1.set_TextMatrix(rowct, 1, accrs.Fields("rsmname").value)
            ' The left join keeps RSMs with no matching dsm, so dsmname can be Null for those
            ' rows.
            myform.MSHFlexGrid1.set_TextMatrix(rowct, 2, accrs.Fields("dsmname").value)
          
            rowct = rowct + 1
            accrs.MoveNext()
        Loop
        ' Skips one row so a blank row separates the data from the total.
        rowct = rowct + 1

        myform.MSHFlexGrid1.row = rowct
        myform.MSHFlexGrid1.col = 0
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(rowct, 0, "TOTAL : ")

        myform.MSHFlexGrid1.row = rowct
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        ' rowct minus 2 equals the number of data rows; with 5 records the total row is 7 and this
        ' writes 5.
        myform.MSHFlexGrid1.set_TextMatrix(rowct, 1, rowct - 2)

        rowct = rowct + 1
        ' Adds one more empty row below the total row.
        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1

        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        pmsCloseProcess(processcntrl)

        pmsCloseProcess(processcntrl)

        ' These objects are closed only after the grid is filled and the log is written.
        accrs.Close()
        accrstemp.Close()
        acccn.Close()

    End Sub

End Class
