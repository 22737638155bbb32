Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.CompilerServices

''' <summary>
''' Parses a filter or find expression once and evaluates it on the current row of a cache. An
''' expression compares operands with = &lt;&gt; &lt; &gt; &lt;= &gt;= or LIKE (* and % match any
''' text) and joins comparisons with AND, OR, NOT and parentheses. An operand is a number, a quoted
''' string ('' stands for one quote) or a field name, which the cache resolves when the row is read.
''' For example, "NAME LIKE 'A*' AND NOT (CITY = 'Paris' OR AGE &gt;= 30)".
''' </summary>
Public Class CacheEvaluator

    ''' <summary>
    ''' When set, two values of different types are converted before they are compared: to numbers
    ''' when both are numeric, to dates when both are dates, else to text.
    ''' </summary>
    Public handleCast As Boolean
    Public ErrMsg As String = ""

    Private Shared ReadOnly sToken As New Regex("\G\s*(?:('(?:[^']|'')*')|(-?\d+(?:\.\d+)?)(?![\w.@#])|(<>|<=|>=|[=<>()])|([\w@][\w.@#]*))")

    Private mText As String = ""
    Private mTokens As List(Of Match)
    Private mPos As Integer
    Private mRoot As Node
    Private mFieldsAllowed As Boolean
    Private mIgnoreCase As Boolean

    ''' <summary>
    ''' An AND, OR or NOT node, a comparison, or (with no Op) an operand: a field name or a literal.
    ''' </summary>
    Private Class Node
        Public Op As String = ""
        Public Left As Node
        Public Right As Node
        Public Value As Object
        Public IsField As Boolean
    End Class

    ''' <summary>
    ''' Returns 0 when the expression parses. Otherwise it returns the 1-based position of the
    ''' fault and ErrMsg says what is wrong. pFieldsAllowed lets names stand for fields of the row;
    ''' pIgnoreCase compares text without regard to case.
    ''' </summary>
    Public Function ParseExpression(pExpression As String, pFieldsAllowed As Boolean, pIgnoreCase As Boolean) As Integer
        Dim lMatch As Match

        mText = RTrim(pExpression)
        mFieldsAllowed = pFieldsAllowed
        mIgnoreCase = pIgnoreCase
        mTokens = New List(Of Match)
        mPos = 0
        ErrMsg = ""

        Try
            Do While mPos < Len(mText)
                lMatch = sToken.Match(mText, mPos)
                If Not lMatch.Success Then
                    mPos = Len(mText) - Len(LTrim(mText.Substring(mPos)))
                    Fail("Unexpected character '" & mText(mPos) & "'", mPos)
                End If
                mTokens.Add(lMatch)
                mPos = lMatch.Index + lMatch.Length
            Loop

            mPos = 0
            mRoot = ParseOr()
            If mPos < mTokens.Count Then Fail("Unexpected '" & Token() & "'")
            Return 0
        Catch lEx As ParseException
            ErrMsg = lEx.Message
            Return lEx.Position + 1
        End Try
    End Function

    Public Function DoEvaluate(pCache As SAFObjCache) As Boolean
        Return Evaluate(mRoot, pCache)
    End Function

    'SECTION :  Parsing
    '================================================================================

    Private Class ParseException
        Inherits Exception
        Public ReadOnly Position As Integer
        Public Sub New(pMessage As String, pPosition As Integer)
            MyBase.New(pMessage)
            Position = pPosition
        End Sub
    End Class

    Private Sub Fail(pMessage As String, Optional pPosition As Integer = -1)
        If pPosition < 0 Then
            pPosition = If(mPos < mTokens.Count, mTokens(mPos).Index + Len(mTokens(mPos).Value) - Len(Token()), Len(mText))
        End If
        Throw New ParseException(pMessage & " at position " & (pPosition + 1), pPosition)
    End Sub

    ''' <summary>The current token's text, or "" past the end.</summary>
    Private Function Token() As String
        If mPos >= mTokens.Count Then Return ""
        Return Trim(mTokens(mPos).Value)
    End Function

    Private Function IsWord(pWord As String) As Boolean
        Return mPos < mTokens.Count AndAlso mTokens(mPos).Groups(4).Success AndAlso
            String.Equals(Token(), pWord, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function ParseOr() As Node
        Dim lNode As Node = ParseAnd()
        Do While IsWord("OR")
            mPos += 1
            lNode = New Node With {.Op = "OR", .Left = lNode, .Right = ParseAnd()}
        Loop
        Return lNode
    End Function

    Private Function ParseAnd() As Node
        Dim lNode As Node = ParseNot()
        Do While IsWord("AND")
            mPos += 1
            lNode = New Node With {.Op = "AND", .Left = lNode, .Right = ParseNot()}
        Loop
        Return lNode
    End Function

    Private Function ParseNot() As Node
        If IsWord("NOT") Then
            mPos += 1
            Return New Node With {.Op = "NOT", .Left = ParseNot()}
        End If
        Return ParseComparison()
    End Function

    Private Function ParseComparison() As Node
        Dim lNode As Node

        If Token() = "(" Then
            mPos += 1
            lNode = ParseOr()
            If Token() <> ")" Then Fail("Missing ')'")
            mPos += 1
            Return lNode
        End If

        lNode = New Node With {.Left = ParseOperand()}

        If IsWord("LIKE") OrElse (mPos < mTokens.Count AndAlso mTokens(mPos).Groups(3).Success AndAlso Token() <> "(" AndAlso Token() <> ")") Then
            lNode.Op = UCase(Token())
            mPos += 1
        Else
            Fail("Comparison expected")
        End If

        lNode.Right = ParseOperand()
        Return lNode
    End Function

    Private Function ParseOperand() As Node
        Dim lText As String = Token()

        If mPos >= mTokens.Count Then Fail("Operand expected")

        With mTokens(mPos).Groups
            If .Item(1).Success Then
                mPos += 1
                Return New Node With {.Value = Mid(lText, 2, Len(lText) - 2).Replace("''", "'")}
            ElseIf .Item(2).Success Then
                mPos += 1
                Return New Node With {.Value = Decimal.Parse(lText, CultureInfo.InvariantCulture)}
            ElseIf .Item(4).Success AndAlso Not (IsWord("AND") OrElse IsWord("OR") OrElse IsWord("NOT") OrElse IsWord("LIKE")) Then
                If Not mFieldsAllowed Then Fail("Field names are not allowed")
                mPos += 1
                Return New Node With {.Value = lText, .IsField = True}
            End If
        End With

        Fail("Operand expected")
        Return Nothing
    End Function

    'SECTION :  Evaluation
    '================================================================================

    Private Function Evaluate(pNode As Node, pCache As SAFObjCache) As Boolean
        Dim lLeft As Object
        Dim lRight As Object
        Dim lComp As Integer

        Select Case pNode.Op
            Case "AND"
                Return Evaluate(pNode.Left, pCache) AndAlso Evaluate(pNode.Right, pCache)
            Case "OR"
                Return Evaluate(pNode.Left, pCache) OrElse Evaluate(pNode.Right, pCache)
            Case "NOT"
                Return Not Evaluate(pNode.Left, pCache)
        End Select

        lLeft = If(pNode.Left.IsField, pCache(pNode.Left.Value), pNode.Left.Value)
        lRight = If(pNode.Right.IsField, pCache(pNode.Right.Value), pNode.Right.Value)

        If pNode.Op = "LIKE" Then
            Return Regex.IsMatch(AsText(lLeft), "^" & Regex.Escape(AsText(lRight)).Replace("\*", ".*").Replace("%", ".*") & "$",
                If(mIgnoreCase, RegexOptions.IgnoreCase, RegexOptions.None) Or RegexOptions.Singleline)
        End If

        If Not handleCast Then
            lComp = If(Operators.ConditionalCompareObjectEqual(lLeft, lRight, mIgnoreCase), 0,
                If(Operators.ConditionalCompareObjectLess(lLeft, lRight, mIgnoreCase), -1, 1))
        ElseIf IsNumeric(lLeft) AndAlso IsNumeric(lRight) Then
            lComp = Decimal.Compare(CDec(lLeft), CDec(lRight))
        ElseIf IsDate(lLeft) AndAlso IsDate(lRight) Then
            lComp = Date.Compare(CDate(lLeft), CDate(lRight))
        Else
            lComp = String.Compare(AsText(lLeft), AsText(lRight), If(mIgnoreCase, StringComparison.CurrentCultureIgnoreCase, StringComparison.CurrentCulture))
        End If

        Select Case pNode.Op
            Case "="
                Return lComp = 0
            Case "<>"
                Return lComp <> 0
            Case "<"
                Return lComp < 0
            Case ">"
                Return lComp > 0
            Case "<="
                Return lComp <= 0
            Case Else
                Return lComp >= 0
        End Select
    End Function

    ''' <summary>A value as text. Nothing and DBNull read as "".</summary>
    Private Shared Function AsText(pValue As Object) As String
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return ""
        Return CStr(pValue)
    End Function

End Class
