Imports System.Text


Public Class pftparser

    ''' <summary>
    ''' Holds the last parsed result; while it is empty, a settings change has nothing to re-parse.
    ''' </summary>
    Private mPFT As String = ""
    ''' <summary>
    ''' Spaces per nesting level in StairMaker; starts at 2, and the setter accepts only values
    ''' above 1.
    ''' </summary>
    Private mTab As Integer
    ''' <summary>
    ''' When set, StairMaker appends else and fi lines onto the preceding if line instead of
    ''' starting new lines.
    ''' </summary>
    Private bGroup As Boolean
    ''' <summary>
    ''' When set, a trailing ( is moved from its line to the start of the next line whose first
    ''' character is I.
    ''' </summary>
    Private bBrackets As Boolean

    Public Delegate Sub PftChangeEventHandler()
    Public Event PftChange As PftChangeEventHandler

    ''' <summary>
    ''' Which delimiter opened the current literal: ' for Unconditional, " for Conditional and | for
    ''' RepeatedCondit.
    ''' </summary>
    Public Enum LiteralType
        NotLiteral = 0
        Unconditional = 1
        Conditional = 2
        RepeatedCondit = 3
    End Enum

    Private Const NewLine As String = Chr(13) + Chr(10)

    Public Property Tabulation() As Integer
        Get
            Return mTab
        End Get
        Set(ByVal Value As Integer)
            ' Values of 1 or less are ignored and keep the current width.
            If Value > 1 Then
                mTab = Value
                If mPFT <> "" Then
                    ' Re-parsing already formatted text works because ParsePft first removes all
                    ' line breaks and collapses the old indentation spaces.
                    mPFT = Me.ParsePft(mPFT)
                    RaiseEvent PftChange()
                End If
            End If
        End Set
    End Property


    Public Property OneStringGroup() As Boolean
        Get
            OneStringGroup = bGroup
        End Get
        Set(ByVal Value As Boolean)
            bGroup = Value
            If mPFT <> "" Then
                mPFT = Me.ParsePft(mPFT)
                RaiseEvent PftChange()
            End If
        End Set
    End Property

    Public Property OpeningBrackets() As Boolean
        Get
            OpeningBrackets = bBrackets
        End Get
        Set(ByVal Value As Boolean)
            bBrackets = Value
            If mPFT <> "" Then
                mPFT = Me.ParsePft(mPFT)
                RaiseEvent PftChange()
            End If
        End Set
    End Property

    Public Property Pft() As String
        Get
            Return mPFT
        End Get
        Set(ByVal Value As String)
            mPFT = Me.ParsePft(Value)
            RaiseEvent PftChange()
        End Set
    End Property

    Public Function ParsePft(ByVal sPft As String) As String
        Dim sbPft As StringBuilder = New StringBuilder
        sbPft.Append(sPft)
        sbPft.Capacity = sbPft.Length
        Dim i As Integer = 0

      

        Dim mLit As LiteralType

        Try
            ' First pass drops every CR and LF, so only the breaks inserted below reach the split.
            While i < sbPft.Length
                If sbPft.Chars(i) = Chr(13) Or sbPft.Chars(i) = Chr(10) Then
                    sbPft.Remove(i, 1)
                Else
                    i = i + 1
                End If
            End While
            i = 0
            While i <= (sbPft.Length - 1)
                Select Case sbPft.Chars(i)
                    ' A quote character toggles the literal state; only the delimiter that opened
                    ' a literal can close it.
                    Case Chr(39), Chr(34), Chr(124)
                        mLit = GetLiteralType(sbPft.Chars(i), mLit)
                    Case Else
                        ' Rewriting happens only outside literals and never at the last character,
                        ' which keeps the two-character look-aheads below inside the text.
                        If (Not (i = sbPft.Length - 1) And mLit = LiteralType.NotLiteral) Then
                            If i > 0 Then
                                ' Collapses a run of spaces to one: for "a   b" with i on the
                                ' first space, two removals leave "a b".
                                While i < (sbPft.Length - 2) AndAlso (sbPft.ToString(i, 2) = "  " Or sbPft.ToString(i - 1, 2) = "  ")
                                    sbPft.Remove(i, 1)
                                End While
                            End If
                            Select Case Char.ToLower(sbPft.Chars(i))
                                Case "&"c
                                    ' &unifor contains the letters if, so its remaining six
                                    ' characters are stepped over to keep a break from being
                                    ' inserted inside the name.
                                    If sbPft.ToString(i, Math.Min(7, sbPft.Length - i)).ToLower = "&unifor" Then
                                        i = i + 6
                                    End If
                                Case Chr(28)
                                    ' Text between Chr(28) and Chr(29) passes through unchanged;
                                    ' with no closing Chr(29), the index runs past the end and the
                                    ' Catch returns an empty result.
                                    While (sbPft.Chars(i) <> Chr(29))
                                        i = i + 1
                                    End While
                                Case "e"c
                                    ' Keywords are matched anywhere outside literals, not only as
                                    ' whole words.
                                    If sbPft.ToString(i, Math.Min(4, sbPft.Length - i)).ToLower = "else" Then
                                        ' Insert puts a CR LF before the keyword; adding 2 lands
                                        ' on the keyword, and the loop's own increment moves past
                                        ' its first letter, so the same match is not made again.
                                        sbPft.Insert(i, NewLine, 1)
                                        i = i + 2
                                    End If
                                Case "i"c
                                    If sbPft.ToString(i, 2).ToLower = "if" Then
                                        sbPft.Insert(i, NewLine, 1)
                                        i = i + 2
                                    End If
                                Case "f"c
                                    If sbPft.ToString(i, 2).ToLower = "fi" Then
                                        sbPft.Insert(i, NewLine, 1)
                                        i = i + 2
                                    End If
                                Case "/"c
                                    If sbPft.ToString(i, 2).ToLower = "/*" Then
                                        sbPft.Insert(i, NewLine, 1)
                                        i = i + 2
                                    End If
                            End Select
                        End If
                End Select
                i = i + 1
            End While
            If sbPft.Length > 0 Then
                ' Drops a leading space and the CR LF that a keyword at the very start produced,
                ' so the split does not begin with an empty line.
                If sbPft.Chars(0) = " " Then sbPft.Remove(0, 1)
                If sbPft.Chars(0) = Chr(13) Then sbPft.Remove(0, 2)
                If sbPft.Chars(sbPft.Length - 1) = " " Then sbPft.Remove(sbPft.Length - 1, 1)
                ' With default settings, "if a then 'x' fi" splits into "if a then 'x'" and "fi",
                ' which StairMaker puts back on one line because grouping is on.
                Return Join(StairMaker(Split(sbPft.ToString, NewLine)), NewLine)
            Else
                Return ""
            End If
        Catch e As Exception
            ' Any exception is shown to the user, and the function falls through to return an
            ' empty string.
            MsgBox(e.Message, MsgBoxStyle.Critical, "Ошибка форматирования")
            sbPft.Remove(0, sbPft.Length)
        Finally
            sbPft = Nothing
        End Try
        Return ""

    End Function

    Private Function StairMaker(ByVal sbSrc() As String) As String()
        Dim i, iLevel As Integer

        Dim sDoubleBracket As String = ""
        Dim ArrLocal As New ArrayList
        For i = 0 To sbSrc.Length - 1
            sbSrc(i) = sbSrc(i).Trim
            ' Brackets gathered from earlier lines, captured before this line adds its own.
            Dim sCarried As String = sDoubleBracket
            If bBrackets = True And sbSrc(i).EndsWith("(") Then
                sDoubleBracket += "("
                ' A line that holds only the bracket is dropped. It stays in sbSrc, where the
                ' look-backs below read it.
                If sbSrc(i) = "(" Then Continue For
                sbSrc(i) = Left(sbSrc(i), sbSrc(i).Length - 1).TrimEnd()
            End If

            Select Case sbSrc(i).Chars(0).ToString.ToUpper
                Case "I"
                    ' The line takes the brackets carried to it and passes its own on.
                    ArrLocal.Add(StrDup(iLevel * mTab, " ") + sCarried + sbSrc(i) + " ")
                    sDoubleBracket = sDoubleBracket.Substring(sCarried.Length)
                    iLevel = iLevel + 1
                Case "E", "F"
                    ' The first line has no line before it, so it is laid out as plain text.
                    Select Case IIf(i > 0, sbSrc(i).Chars(0).ToString.ToUpper, "")
                        Case "E"
                            ' With grouping, an else directly after its if line is appended to
                            ' that output line instead of starting a new one.
                            If CType(sbSrc(i - 1).Chars(0), String).ToUpper = "I" And bGroup = True Then
                                ArrLocal(ArrLocal.Count - 1) += sbSrc(i) + " "
                            Else
                                ArrLocal.Add(StrDup((iLevel - 1) * mTab, " ") + sbSrc(i) + " ")
                            End If

                        Case "F"
                            ' The level is lowered before indenting, so fi lines up with its if.
                            iLevel = iLevel - 1
                            
                            ' Grouping also covers if, else and fi on consecutive lines. IIf
                            ' evaluates all its arguments, so the i-2 index is guarded to stay at
                            ' 0 when i is 1.
                            Select Case ((CType(sbSrc(i - 1).Chars(0), String).ToUpper = "I") Or  _
                                        (IIf((i > 1), (CType(sbSrc(i - 1).Chars(0), String).ToUpper = "E" And CType(sbSrc(IIf((i > 1), (i - 2), 0)).Chars(0), String).ToUpper = "I"), False))) And bGroup = True
                                Case True
                                    ArrLocal(ArrLocal.Count - 1) += sbSrc(i) + " "
                                Case False
                                    ArrLocal.Add(StrDup(iLevel * mTab, " ") + sbSrc(i) + " ")
                            End Select
                        Case Else
                            ' Lines not starting with I, E or F are added with no indent.
                            ArrLocal.Add(sbSrc(i) + " ")
                    End Select
                Case Else
                    ArrLocal.Add(sbSrc(i) + " ")
            End Select
        Next
        ReDim sbSrc(ArrLocal.Count)
        ArrLocal.CopyTo(sbSrc)
        ArrLocal = Nothing
        Return sbSrc
    End Function

    ''' <summary>
    ''' Returns the literal state after reading chLit. A delimiter opens its own kind from
    ''' NotLiteral, closes its own kind, and is ignored inside the other kinds, so in 'a"b' the
    ''' state stays Unconditional throughout.
    ''' </summary>
    Private Function GetLiteralType(ByVal chLit As Char, _
                                    ByVal mLit As LiteralType) As LiteralType
        Select Case chLit
            Case Chr(39)
                Select Case mLit
                    Case LiteralType.NotLiteral
                        Return LiteralType.Unconditional
                    Case LiteralType.Unconditional
                        Return LiteralType.NotLiteral
                    Case Else
                        Return mLit

                End Select
            Case Chr(34)
                Select Case mLit
                    Case LiteralType.NotLiteral
                        Return LiteralType.Conditional
                    Case LiteralType.Conditional
                        Return LiteralType.NotLiteral
                    Case Else
                        Return mLit
                End Select
            Case "|"
                Select Case mLit
                    Case LiteralType.NotLiteral
                        Return LiteralType.RepeatedCondit
                    Case LiteralType.RepeatedCondit
                        Return LiteralType.NotLiteral
                    Case Else
                        Return mLit
                End Select
            Case Else
                Return mLit
        End Select
    End Function

    ''' <summary>
    ''' Defaults are two spaces per level, grouping on, and brackets left in place.
    ''' </summary>
    Public Sub New()
        mTab = 2
        bGroup = True
        bBrackets = False
    End Sub

End Class
