<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class KernelTests
    ''' <summary>
    ''' Asks for the line length first and sizes the builder one larger, so the characters fit
    ''' before they are fetched.
    ''' </summary>
    Private Shared Function Chars(ByVal session As Integer, ByVal line As Integer) As String
        Dim length As Integer
        E13B_ResultLineLength(session, line, length)
        Dim text As New System.Text.StringBuilder(length + 1)
        Assert.Equal(E13B_OK, E13B_ResultLineChars(session, line, text))
        Return text.ToString()
    End Function

    <Fact>
    Public Sub ReadsTheSampleLinesWithAConfidenceAndRectForEachChar()
        Dim session, lines As Integer
        Assert.Equal(E13B_OK, E13B_Init(Nothing, Nothing, session))
        Dim dib = E13B_LoadImage(session, "sample.bmp")
        Assert.Equal(E13B_OK, E13B_Read(session, dib, False))
        E13B_ResultLinesCount(session, lines)
        Assert.Equal(2, lines)
        Assert.Equal("T012345678T", Chars(session, 0))
        Assert.Equal("9876D543UA0012A", Chars(session, 1))
        ' Upper bound 14 gives 15 slots, one per character of "9876D543UA0012A".
        Dim confidences(14) As Single, rects(14) As Rect
        Assert.Equal(E13B_OK, E13B_ResultLineConfidences(session, 1, confidences(0)))
        Assert.Equal(E13B_OK, E13B_ResultLineRects(session, 1, rects(0)))
        Assert.All(confidences, Sub(c) Assert.Equal(1.0F, c))
        Assert.All(rects, Sub(r) Assert.Equal({72, 98}, {r.Top, r.Bottom}))
        ' The line starts at the first character's span of 30 to 50 and ends at the last
        ' character's span of 432 to 452.
        Assert.Equal({30, 50, 432, 452}, {rects(0).Left, rects(0).Right, rects(14).Left, rects(14).Right})
        E13B_FreeImage(session, dib)
        ' Once freed, the image handle is rejected instead of being read again.
        Assert.Equal(E13B_INVALIDDIB, E13B_Read(session, dib, False))
        E13B_Done(session)
    End Sub

    <Fact>
    Public Sub SpacesAndSymbolsFollowTheParameters()
        Dim session As Integer
        E13B_Init(Nothing, Nothing, session)
        E13B_SetParameter(session, E13BPARAM_RECOGNIZESPACE, 1)
        E13B_SetParameter(session, E13BPARAM_SYMBOL2, AscW("$"c))
        ' Parameter id 10 is refused, while the two settings above are accepted.
        Assert.Equal(E13B_INVALIDPARAMETER, E13B_SetParameter(session, 10, 1))
        E13B_Read(session, E13B_LoadImage(session, "sample.bmp"), False)
        ' With spaces on and the second symbol set to "$", the "UA0012A" of the default read
        ' becomes "U $0012$".
        Assert.Equal("9876D543U $0012$", Chars(session, 1))
        E13B_Done(session)
    End Sub

    <Fact>
    Public Sub GivesTheErrorCodes()
        Dim session, length As Integer
        ' A non-empty key makes initialization fail with a negative code.
        Assert.True(E13B_Init(Nothing, "key", session) < 0)
        E13B_Init(Nothing, Nothing, session)
        Assert.Equal(E13B_INVALIDPARAMETER, E13B_LoadImage(session, "missing.bmp"))
        Assert.Equal(E13B_INVALIDLINE, E13B_ResultLineLength(session, 0, length))
        E13B_Done(session)
        ' After E13B_Done the same session number is no longer accepted.
        Assert.Equal(E13B_INVALIDHANDLE, E13B_LoadImage(session, "sample.bmp"))
    End Sub
End Class
