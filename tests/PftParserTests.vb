Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Each test gets its own instance of this class, since xUnit builds one per test, and Dispose runs
''' after that test.
''' </summary>
Public Class PftParserTests
    Implements IDisposable

    ' Closes any error box a test opens, so a test that fails through it ends instead of waiting.
    Private ReadOnly closer As New Timer With {.Interval = 200}
    ''' <summary>
    ''' Holds the title of the last form the timer closed. It stays Nothing if no form was open at a
    ''' tick, and the error-box test reads it.
    ''' </summary>
    Private boxTitle As String

    Public Sub New()
        AddHandler closer.Tick,
            Sub()
                ' The open forms are copied to a list first, so closing one doesn't change the
                ' collection while it is being walked.
                For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                    boxTitle = box.Text
                    box.Close()
                Next
            End Sub
        closer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        closer.Dispose()
    End Sub

    ''' <summary>
    ''' Every formatted line ends in CRLF, including the last, so Lines("a ","b ") gives "a " CRLF
    ''' "b " CRLF.
    ''' </summary>
    Private Shared Function Lines(ParamArray text() As String) As String
        Return Join(text, vbCrLf) + vbCrLf
    End Function

    Private Shared Function Format(ByVal text As String) As String
        Return New PFTParser.pftparser().ParsePft(text)
    End Function

    Private Const Nested As String = "if a then if b then 'x' else 'y' fi fi"

    <Fact>
    Public Sub ParsePftBreaksAndIndentsByNesting()
        ' The inner if is indented by two spaces, and its then, else and fi stay on one line. Each
        ' output line keeps a trailing space.
        Assert.Equal(Lines("if a then ", "  if b then 'x' else 'y' fi ", "fi "), Format(Nested))
        ' Text before an if ends its own line, and the if starts a new one at the left margin.
        Assert.Equal(Lines("f(val(v1),5,0), ", "if a then x fi "), Format("f(val(v1),5,0), if a then x fi"))
    End Sub

    <Fact>
    Public Sub SettingPftStoresFormattedTextAndRaisesPftChange()
        Dim parser As New PFTParser.pftparser
        Dim seen As String = Nothing
        ' The handler reads Pft, so the assertion shows the event fires only after the formatted
        ' text is stored.
        AddHandler parser.PftChange, Sub() seen = parser.Pft
        parser.Pft = "if a then x fi"
        Assert.Equal(Lines("if a then x fi "), seen)
    End Sub

    ' Sets Pft to text, then changes an option, which must raise PftChange once.
    Private Shared Function AfterOptionChange(ByVal text As String, ByVal change As Action(Of PFTParser.pftparser)) As String
        Dim parser As New PFTParser.pftparser
        parser.Pft = text
        Dim changes As Integer = 0
        ' The handler is attached after Pft is set, so only events raised by the option change are
        ' counted.
        AddHandler parser.PftChange, Sub() changes += 1
        change(parser)
        Assert.Equal(1, changes)
        Return parser.Pft
    End Function

    <Fact>
    Public Sub TabulationReformatsStoredTextAndIgnoresOneOrLess()
        ' Setting 4 reformats the text with four-space indents. The later 1 changes nothing and
        ' raises no event, which keeps the count at one.
        Assert.Equal(Lines("if a then ", "    if b then 'x' else 'y' fi ", "fi "),
                     AfterOptionChange(Nested, Sub(parser)
                                                   parser.Tabulation = 4
                                                   parser.Tabulation = 1
                                               End Sub))
    End Sub

    <Fact>
    Public Sub OneStringGroupOffPutsElseAndFiOnTheirOwnLines()
        ' With grouping off, the inner else and fi each take their own line at the inner indent.
        Assert.Equal(Lines("if a then ", "  if b then 'x' ", "  else 'y' ", "  fi ", "fi "),
                     AfterOptionChange(Nested, Sub(parser) parser.OneStringGroup = False))
    End Sub

    <Fact>
    Public Sub OpeningBracketsMovesTrailingBracketToTheIfLine()
        Const text As String = "v1,(if p(v2) then v2 fi)"
        ' By default the opening bracket stays at the end of the previous line. With the option
        ' on, it moves to the start of the if line.
        Assert.Equal(Lines("v1,( ", "if p(v2) then v2 fi) "), Format(text))
        Assert.Equal(Lines("v1, ", "(if p(v2) then v2 fi) "), AfterOptionChange(text, Sub(parser) parser.OpeningBrackets = True))
        Assert.Equal(Lines("(if a then ", "  (if b then x fi) ", "fi) "), AfterOptionChange("(if a then (if b then x fi) fi)", Sub(parser) parser.OpeningBrackets = True))
    End Sub

    <Fact>
    Public Sub UnformattableTextShowsErrorBoxAndGivesEmptyText()
        ' A Chr(28) with no closing Chr(29) yields an empty string and opens an error box, which
        ' the timer closes.
        Assert.Equal("", Format("v1 " + Chr(28) + "if a"))
        Assert.Equal("Ошибка форматирования", boxTitle)
    End Sub

    <Fact>
    Public Sub LiteralsCommentsAndUniforAreLeftAlone()
        Assert.Equal(Lines("'if  x' ""fi"" |else| ", "if a then b fi "), Format("'if  x' ""fi"" |else| if a then b fi"))
        Assert.Equal(Lines("'a""if' "), Format("'a""if'"))
        Assert.Equal(Lines("v1 " + Chr(28) + "if  fi" + Chr(29) + " v2 "), Format("v1 " + Chr(28) + "if  fi" + Chr(29) + " v2"))
        Assert.Equal(Lines("&unifor('Av1') "), Format("&unifor('Av1')"))
        Assert.Equal(Lines("if a then x fi ", "/* note */ "), Format("if a then x fi /* note */"))
    End Sub

    <Fact>
    Public Sub SpacesAndLineBreaksAreSqueezed()
        Assert.Equal(Lines("v1 v2 ", "if a then x fi "), Format("v1   v2" + vbCrLf + "if  a then x fi"))
        Assert.Equal(Lines("v1 "), Format("v1   "))
    End Sub

    <Fact>
    Public Sub KeywordChecksNearTheEndStayInsideTheText()
        ' Both inputs end right after a short token, so any keyword lookahead has to stop at the
        ' end of the text.
        Assert.Equal(Lines("v200^e/ "), Format("v200^e/"))
        Assert.Equal(Lines("v1& "), Format("v1&"))
    End Sub

    <Fact>
    Public Sub FiJoinsItsOwnIfOrElseLineOnly()
        Assert.Equal(Lines("if p(v1) then v1 fi ", "if p(v2) then v2 fi "), Format("if p(v1) then v1 fi if p(v2) then v2 fi"))
        ' The inner fi closes its own if line. The outer else and fi take separate lines at the
        ' outer indent.
        Assert.Equal(Lines("if a then ", "  if b then x fi ", "else y ", "fi "), Format("if a then if b then x fi else y fi"))
        Assert.Equal(Lines("if a then ", "/* x */ ", "fi "), Format("if a then /* x */ fi"))
    End Sub

End Class
