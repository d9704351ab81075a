' Builds a management hierarchy report in a six-column grid on the passed form. Each dsm row is
' followed by its rsm rows, each rsm by its asm rows, each asm by its msr rows, and each msr by
' its party rows. Each level is read by a nested query on one connection, filtered by the current
' parent's number. A yellow total row gives the overall row count and the count for each level.
' The form is then shown or hidden according to letterformat and a user log entry is written.
Imports System.Windows.Forms
Imports System.Drawing
Imports ADODB
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class PmsMGTReportNet4

  Public Sub MarketingHierarchy(ByVal myform As Object, ByVal constring As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
    ' Any runtime error skips only the failing statement and the routine carries on; a query
    ' that fails to open ends the report, since its loop would never end.
    On Error Resume Next
    Dim acc As New clsPmsErrorLog
    Dim pmscn As New ADODB.Connection
    Dim isql As String
    Dim rs As New ADODB.Recordset
    Dim rs1 As New ADODB.Recordset
    Dim rs2 As New ADODB.Recordset
    Dim rs3 As New ADODB.Recordset
    Dim rs4 As New ADODB.Recordset
    pmscn.Open(constring)
    Dim i As Integer
    ' recno is the next grid row to fill. recno1 to recno4 hold the current dsm, rsm, asm and msr
    ' numbers used to filter each child query.
    Dim recno, recno1, recno2, recno3, recno4 As Object
    Dim a(10) As String
    myform.MSHFlexGrid1.Cols = 6
    ' The grid starts with the header plus one spare row, and every filled row adds another, so
    ' one empty row always sits below the last filled row.
    myform.MSHFlexGrid1.Rows = 3
    myform.MSHFlexGrid1.Fixedrows = 1

    a(0) = "NO"
    a(1) = "DSM"
    a(2) = "RSM"
    a(3) = "ASM"
    a(4) = "MSR"
    a(5) = "PARTY NAME"
    For i = 0 To 5
      myform.MSHFlexGrid1.set_TextMatrix(0, i, a(i))
      myform.MSHFlexGrid1.set_ColWidth(i, 2500)
    Next


    Dim strmsg, strCaption As String
    Dim CountTotal, count As Long
    '*************DSM BEGIN************************************'

    isql = "select * from dsm"
    rs.Open(isql, pmscn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
    If rs.State <> 1 Then GoTo CloseAll
    ' On an empty set EOF is already true, so the loop is skipped without moving.
    If rs.RecordCount > 0 Then rs.MoveFirst()

    recno = 1
    CountTotal = rs.RecordCount
    ' These counters start as Nothing, which late-bound addition treats as zero, so the first
    ' increment gives 1.
    Dim rc, process As Object
    Dim dsmcount, rsmcount, asmcount, msrcount, partycount As Object

    Do While rs.EOF <> True
      ' letterformat is an Integer, so this holds only when it is 0; any other value builds the
      ' grid with no progress window.
      If letterformat = False Then
        strmsg = rs.AbsolutePosition
        count = strmsg
        strCaption = "Management Hierarchy Detail"
        ' The progress window opens on the first dsm record. On later records a True status from
        ' pmsProcessStatus jumps to CloseAll, skipping the total row, form display and log entry.
        If Val(count) = 1 Then
          process = pmsSetProcess("Please Wait !!! Preparing Report.....", strCaption)
        Else
          If pmsProcessStatus(process) = True Then GoTo CloseAll
        End If
        strmsg = "Gathering Information....."
      End If

      ' Column 0 tags each row with its level and number, and the name goes in that level's own
      ' column, so deeper levels appear further right. For example, dsmno 7 gives "DSM-7", because
      ' LTrim removes the leading space Str adds to positive numbers.
      myform.MSHFlexGrid1.set_TextMatrix(recno, 0, "DSM" & "-" & LTrim(Str(rs.Fields("dsmno").Value)))
      rc = rc + 1
      myform.MSHFlexGrid1.set_TextMatrix(recno, 1, rs.Fields("dsmname").Value)
      dsmcount = dsmcount + 1
      myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
      recno = recno + 1
      recno1 = rs.Fields("dsmno").Value


      isql = "select rsm.* from rsm where dsmno =" & RTrim(LTrim(Str((recno1))))
      ' The same recordset object is reopened for every parent, which relies on the Close after
      ' its loop.
      rs1.Open(isql, pmscn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
      If rs1.State <> 1 Then GoTo CloseAll
      If rs1.RecordCount > 0 Then rs1.MoveFirst()

      Do While rs1.EOF <> True

        myform.MSHFlexGrid1.set_TextMatrix(recno, 0, "RSM" & "-" & LTrim(Str(rs1.Fields("rsmno").Value)))
        rc = rc + 1
        myform.MSHFlexGrid1.set_TextMatrix(recno, 2, rs1.Fields("rsmname").Value)
        rsmcount = rsmcount + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        recno = recno + 1
        recno2 = rs1.Fields("rsmno").Value

        isql = "select asm.* from asm where rsmno =" & RTrim(LTrim(Str((recno2))))
        rs2.Open(isql, pmscn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rs2.State <> 1 Then GoTo CloseAll
        If rs2.RecordCount > 0 Then rs2.MoveFirst()

        Do While rs2.EOF <> True

          myform.MSHFlexGrid1.set_TextMatrix(recno, 0, "ASM" & "-" & LTrim(Str(rs2.Fields("asmno").Value)))
          rc = rc + 1
          myform.MSHFlexGrid1.set_TextMatrix(recno, 3, rs2.Fields("asmname").Value)
          asmcount = asmcount + 1
          myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
          recno = recno + 1
          recno3 = rs2.Fields("asmno").Value


          isql = "select msr.* from msr where asmno =" & RTrim(LTrim(Str((recno3))))
          rs3.Open(isql, pmscn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
          If rs3.State <> 1 Then GoTo CloseAll
          If rs3.RecordCount > 0 Then rs3.MoveFirst()

          Do While rs3.EOF <> True

            myform.MSHFlexGrid1.set_TextMatrix(recno, 0, "MSR" & "-" & LTrim(Str(rs3.Fields("msrno").Value)))
            rc = rc + 1
            myform.MSHFlexGrid1.set_TextMatrix(recno, 4, rs3.Fields("msrname").Value)
            msrcount = msrcount + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            recno = recno + 1
            recno4 = rs3.Fields("msrno").Value

            ' Party rows need only the code and name.
            isql = "select party.pcode,party.pname  from party where msrno =" & RTrim(LTrim(Str((recno4))))
            rs4.Open(isql, pmscn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If rs4.State <> 1 Then GoTo CloseAll
            If rs4.RecordCount > 0 Then rs4.MoveFirst()

            Do While rs4.EOF <> True

              myform.MSHFlexGrid1.set_TextMatrix(recno, 0, "PARTY" & "-" & LTrim(Str(rs4.Fields("pcode").Value)))
              ' rc counts rows at every level, so it ends equal to the number of data rows
              ' written.
              rc = rc + 1
              myform.MSHFlexGrid1.set_TextMatrix(recno, 5, rs4.Fields("pname").Value)
              partycount = partycount + 1
              myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
              recno = recno + 1
              rs4.MoveNext()

            Loop
            rs4.Close()

            rs3.MoveNext()

          Loop
          rs3.Close()

          rs2.MoveNext()

        Loop
        rs2.Close()

        rs1.MoveNext()

      Loop
      rs1.Close()

      rs.MoveNext()

    Loop
    rs.Close()
    ' With n data rows, recno is n+1 here, which is an empty row. Adding one leaves that row blank
    ' as a separator and puts the totals at n+2. For n=2, rows 1–2 hold data, row 3 is blank, row
    ' 4 holds the totals and Rows becomes 6.
    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
    recno = recno + 1
    ' Setting row and col selects a single cell, so cellbackcolor colours only that cell; this is
    ' repeated for each column.
    myform.MSHFlexGrid1.row = recno
    myform.MSHFlexGrid1.col = 0
    myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
    myform.MSHFlexGrid1.set_TextMatrix(recno, 0, "TOTAL : " & rc)
    myform.MSHFlexGrid1.row = recno
    myform.MSHFlexGrid1.col = 1
    myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
    myform.MSHFlexGrid1.set_TextMatrix(recno, 1, dsmcount)
    myform.MSHFlexGrid1.row = recno
    myform.MSHFlexGrid1.col = 2
    myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
    myform.MSHFlexGrid1.set_TextMatrix(recno, 2, rsmcount)
    myform.MSHFlexGrid1.row = recno
    myform.MSHFlexGrid1.col = 3
    myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
    myform.MSHFlexGrid1.set_TextMatrix(recno, 3, asmcount)
    myform.MSHFlexGrid1.row = recno
    myform.MSHFlexGrid1.col = 4
    myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
    myform.MSHFlexGrid1.set_TextMatrix(recno, 4, msrcount)
    myform.MSHFlexGrid1.row = recno
    myform.MSHFlexGrid1.col = 5
    myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
    myform.MSHFlexGrid1.set_TextMatrix(recno, 5, partycount)


    ' The font is rebuilt with the same name and size, because only the style changes.
    myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
    myform.Text = "||Management Hierarchy Detail||"
    myform.Label3.Text = "Management Hierarchy Detail"
    If letterformat = False Then
      myform.Show()
    Else
      myform.Hide()
    End If
    ' The log entry receives the form title and at most the first 200 characters of the label.
    WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
' Both the normal path and every early jump end here, closing the progress window and the
' connection.
CloseAll:
    pmsCloseProcess(process)
    pmscn.Close()
  End Sub


End Class
