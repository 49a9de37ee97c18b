''' <summary>
''' Drives the form on the sample image and on a missing file, checking the text box contents.
''' </summary>
Public Class Form1Tests
    <Fact>
    Public Sub ShowsTheSampleLinesAndTheLoadError()
        Dim form As New Form1()
        form.Show()
        form.ReadImage("sample.bmp")
        Dim box As TextBox = form.Controls("ResultTextBox")
        Dim lines = box.Lines
        Assert.Equal({"T012345678T", "  T 1.00 top 30 left 30 right 50 bottom 56"}, lines.Take(2))
        ' The first line has 11 characters, so it fills index 0 plus 11 detail rows, putting the
        ' second line at index 12.
        Assert.Equal("9876D543UA0012A", lines(12))
        form.ReadImage("missing.bmp")
        Assert.Equal("E13B_LoadImage returned " & E13B_INVALIDPARAMETER, box.Text.Trim())
        form.Close()
    End Sub
End Class
