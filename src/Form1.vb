''' <summary>
''' Runs check-code recognition on an image file the user picks and shows the result lines in a text
''' box, using one session that is opened when the form loads and closed when it closes. ReadImage
''' sets the space option, loads the image, reads it, then for each result line fetches its length,
''' characters, confidences and rectangles in turn. Each character gets a detail row under its line.
''' Check turns a negative code into an exception, so the first failing call ends the read and its
''' message is shown. The Finally block frees the loaded image and always writes the collected text.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Handle filled by E13B_Init through its ByRef argument and passed to every later call, so it
    ''' must stay valid until E13B_Done runs on close.
    ''' </summary>
    Private session As Integer

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim code = E13BDemo.E13B_Init(Nothing, Nothing, session)
        If code < 0 Then ResultTextBox.Text = "E13B_Init returned " & code
    End Sub

    Private Sub Form1_FormClosed(ByVal sender As System.Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        E13BDemo.E13B_Done(session)
    End Sub

    Private Sub OpenButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenButton.Click
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then ReadImage(OpenFileDialog1.FileName)
    End Sub

    ''' <summary>Reads the image in the order that E13BDemo's summary gives; a negative result ends the read.</summary>
    Public Sub ReadImage(ByVal fileName As String)
        Dim text As New System.Text.StringBuilder
        Dim dib, lines, length As Integer
        Try
            Check("E13B_SetParameter", E13BDemo.E13B_SetParameter(session, E13BDemo.E13BPARAM_RECOGNIZESPACE, If(SpacesCheckBox.Checked, 1, 0)))
            ' Check returns the code unchanged, so a successful load yields the image handle here;
            ' on failure it throws before assigning, leaving dib at 0.
            dib = Check("E13B_LoadImage", E13BDemo.E13B_LoadImage(session, fileName))
            Check("E13B_Read", E13BDemo.E13B_Read(session, dib, SingleLineCheckBox.Checked))
            Check("E13B_ResultLinesCount", E13BDemo.E13B_ResultLinesCount(session, lines))
            For line = 0 To lines - 1
                Check("E13B_ResultLineLength", E13BDemo.E13B_ResultLineLength(session, line, length))
                ' VB array bounds are upper bounds, so these arrays have length + 1 slots,
                ' matching the builder's capacity of one more than the character count.
                Dim chars As New System.Text.StringBuilder(length + 1)
                Dim confidences(length) As Single
                Dim rects(length) As E13BDemo.Rect
                Check("E13B_ResultLineChars", E13BDemo.E13B_ResultLineChars(session, line, chars))
                ' Passing the first element by reference lets the call fill the whole line's
                ' values starting there.
                Check("E13B_ResultLineConfidences", E13BDemo.E13B_ResultLineConfidences(session, line, confidences(0)))
                Check("E13B_ResultLineRects", E13BDemo.E13B_ResultLineRects(session, line, rects(0)))
                text.AppendLine(chars.ToString())
                For i = 0 To length - 1
                    ' One row per character, for example "  T 1.00 top 30 left 30 right 50 bottom
                    ' 56".
                    text.AppendFormat("  {0} {1:0.00} top {2} left {3} right {4} bottom {5}", chars(i), confidences(i), rects(i).Top, rects(i).Left, rects(i).Right, rects(i).Bottom).AppendLine()
                Next
            Next
        Catch ex As ApplicationException
            text.AppendLine(ex.Message)
        Finally
            ' Frees only a handle that loading actually returned; when loading failed dib is still
            ' 0 and nothing is freed.
            If dib > 0 Then E13BDemo.E13B_FreeImage(session, dib)
            ResultTextBox.Text = text.ToString()
        End Try
    End Sub

    Private Function Check(ByVal name As String, ByVal code As Integer) As Integer
        If code < 0 Then Throw New ApplicationException(name & " returned " & code)
        Return code
    End Function
End Class
