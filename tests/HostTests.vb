''' <summary>The example host's own part: the entry named on its command line.</summary>
Public Class HostTests
    <Fact>
    Public Sub AnEntryNameThatIsNotThereIsSaidAndTheHostEnds()
        Dim said As New IO.StringWriter
        Dim was As IO.TextWriter = Console.Error
        Console.SetError(said)
        Try
            Assert.Equal(1, Program.Main({NewSeededDb(), "NoSuchReport_Main"}))
        Finally
            Console.SetError(was)
        End Try
        Assert.Contains("There is no report entry named NoSuchReport_Main.", said.ToString())
    End Sub
End Class
