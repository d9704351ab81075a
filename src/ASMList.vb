' Builds a grid report of ASM records with their RSM names on the passed-in form, then adds a
' yellow total row, writes a user log entry and shows or hides the form. It opens its own
' connection and runs two queries. The first counts the asm rows to size the grid. The second
' joins asm to rsm, ordered by rsmno, and its rows are copied into grid rows starting at 1. When
' letterformat is 0, pmsSetProcess and pmsProcessStatus run on each record, and the report stops
' early, closing all recordsets and the connection, when the status call returns true.
Partial Public Class PmsMGTReportNet4

    Public Sub ASMList(ByVal myform As Object, ByVal constring As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and execution carries on with the next line, so errors
        ' never reach the caller.
        On Error Resume Next
        Dim I As Integer
        Dim J As Long
        Dim recpos As Long
        Dim msg As String
        Dim index As Object
        Dim tag_set As Object
        Dim Msgs As Object
        Dim ObjErr As New clsPmsErrorLog
        Dim DbCon As New ADODB.Connection
        DbCon.Open(constring)
        Dim rdbtable As New ADODB.Recordset
        Dim lsrs_vch As New ADODB.Recordset
        Dim rs As Object
        Dim lsSql As Object
        Dim columnname() As String
        columnname = New String(10) {}

        ' tag_set ends at 3 and becomes the column count; index 0 of columnname stays unused, so
        ' the header loop puts columnname(I) into column I-1.
        tag_set = 1 : columnname(tag_set) = "NO"
        tag_set += 1 : columnname(tag_set) = "ASM NAME"
        tag_set += 1 : columnname(tag_set) = "RSM NAME"


        lsSql = "select * from asm "
        lsrs_vch.Open(lsSql, DbCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' With n asm rows this gives n+3 rows: header row 0, data rows 1..n, a blank row n+1 and
        ' the total row n+2.
        myform.MSHFlexGrid1.Rows = lsrs_vch.RecordCount + 3


        myform.MSHFlexGrid1.set_Cols(tag_set)
        myform.MSHFlexGrid1.Fixedrows = 1

        For I = 1 To tag_set
            myform.MSHFlexGrid1.Col = I - 1
            myform.MSHFlexGrid1.Row = 0
            myform.MSHFlexGrid1.Text = columnname(I)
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

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, _
                                      myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "List Of The ASM"
        myform.Label3.Text = "List Of The ASM"

        lsSql = "select asm.* ,rsm.rsmname from (asm  left join rsm on rsm.rsmno = asm.rsmno) order by asm.rsmno"
        rdbtable.Open(lsSql, DbCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


        I = 1


        If rdbtable.RecordCount > 0 Then
            rdbtable.MoveFirst()
        End If

        J = rdbtable.RecordCount
        Do While Not rdbtable.EOF
            If letterformat = 0 Then
                ' AbsolutePosition is 1 only on the first record, so the wait display is created
                ' once there; every later record checks its status instead.
                index = rdbtable.AbsolutePosition
                recpos = index
                Msgs = "List Of The ASM"
                If Val(recpos) = 1 Then
                    rs = pmsSetProcess("Please Wait !!! Preparing Report.....", Msgs)
                Else
                    If pmsProcessStatus(rs, "") Then
                        rdbtable.Close()
                        lsrs_vch.Close()
                        DbCon.Close()
                        Exit Sub
                    End If
                End If
                msg = "Gathering Information....."
            End If

            myform.MSHFlexGrid1.set_TextMatrix(I, 0, rdbtable.Fields("asmno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(I, 1, rdbtable.Fields("asmname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(I, 2, rdbtable.Fields("rsmname").Value)

            I = I + 1
            rdbtable.MoveNext()
        Loop

        I = I + 1
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 0
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(I, 0, "TOTAL : ")

        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, I - 2)
        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
        I = I + 1

        ' The label text is cut to its first 200 characters for the log entry.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' rs is only assigned when letterformat is 0 and at least one record was read; otherwise
        ' it is passed here unassigned.
        Call pmsCloseProcess(rs)

        rdbtable.Close()
        lsrs_vch.Close()
        DbCon.Close()

    End Sub

End Class
