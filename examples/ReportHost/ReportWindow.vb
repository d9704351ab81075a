''' <summary>
''' The host's report window: the grid and caption every report fills, and the lists a few
''' reports read.
''' </summary>
Public Class ReportWindow
    Inherits Form

    Public MSHFlexGrid1 As New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
    Public Label3 As New Label
    Public List1 As New ListBox
    Public List2 As New ListBox
    Public Combo1 As New ComboBox

    Public Sub New()
        Size = New Drawing.Size(1000, 650)
        Label3.Dock = DockStyle.Top
        Label3.Height = 40
        MSHFlexGrid1.Dock = DockStyle.Fill
        List1.Visible = False
        List2.Visible = False
        Combo1.Visible = False
        Controls.AddRange(New Control() {MSHFlexGrid1, Label3, List1, List2, Combo1})
    End Sub
End Class
