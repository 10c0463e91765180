' Stand-in for the CAD program's API (stubs/README.md): the host's input queue (HostInput) that the prompts read from.
' One line = one answer: entity: handle (hex) or point "x,y" (the nearest entity); selection: handles (and points,
' ALL, L) separated by spaces; point: "x,y[,z]"; empty line = Enter; "*Cancel*" cancels; no more input = Cancel.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    Public NotInheritable Class HostInput
        Private Sub New()
        End Sub

        Private Shared ReadOnly _lines As New LinkedList(Of String)
        Private Shared ReadOnly _commands As New Queue(Of String)

        ' Where lines come from when the queue is empty (the host: standard input or the script); Nothing = no more.
        Public Shared Property LineSource As Func(Of String)

        Public Shared Sub Feed(ParamArray lines As String())
            For Each l In lines
                _lines.AddLast(l)
            Next
        End Sub

        ' Puts lines in front of the waiting ones (they are read first, in this order).
        Public Shared Sub FeedFront(lines As IEnumerable(Of String))
            Dim node As LinkedListNode(Of String) = Nothing
            For Each l In lines
                If node Is Nothing Then
                    node = _lines.AddFirst(l)
                Else
                    node = _lines.AddAfter(node, l)
                End If
            Next
        End Sub

        ' The next line, or Nothing when the input is exhausted.
        Public Shared Function NextLine() As String
            If _lines.Count > 0 Then
                Dim l = _lines.First.Value
                _lines.RemoveFirst()
                Return l
            End If
            If LineSource IsNot Nothing Then Return LineSource.Invoke()
            Return Nothing
        End Function



        ' Text sent to the command line (AcadDocument.SendCommand): it runs after the current command.
        Public Shared Sub PostCommand(text As String)
            _commands.Enqueue(text)
        End Sub

        Public Shared ReadOnly Property HasPostedCommands As Boolean
            Get
                Return _commands.Count > 0
            End Get
        End Property

        ' The texts sent since the last call, split into inputs: each CR or LF ends one input.
        Public Shared Function TakePostedInputs() As List(Of String)
            Dim res As New List(Of String)
            While _commands.Count > 0
                Dim t = _commands.Dequeue().Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
                Dim parts = t.Split(ChrW(13))
                For k = 0 To parts.Length - 1
                    If k = parts.Length - 1 AndAlso parts(k) = "" Then Exit For
                    res.Add(parts(k))
                Next
            End While
            Return res
        End Function

        Public Shared Function TryParsePoint(text As String, ByRef p As Point3d) As Boolean
            Dim parts = text.Trim().Split(","c)
            If parts.Length < 2 OrElse parts.Length > 3 Then Return False
            Dim v(2) As Double
            For k = 0 To parts.Length - 1
                If Not Double.TryParse(parts(k).Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v(k)) Then Return False
            Next
            p = New Point3d(v(0), v(1), v(2))
            Return True
        End Function

        ' CAD wildcard match (wcmatch): comma-separated patterns, * ? # @ . [..] [~..] ~ (negation) and ` (escape), any case.
        Public Shared Function WcMatch(value As String, pattern As String) As Boolean
            value = If(value, "")
            For Each p In SplitPatterns(If(pattern, ""))
                Dim neg = p.StartsWith("~")
                Dim rx = PatternToRegex(If(neg, p.Substring(1), p))
                Dim m = Text.RegularExpressions.Regex.IsMatch(value, rx, Text.RegularExpressions.RegexOptions.IgnoreCase)
                If m Xor neg Then Return True
            Next
            Return False
        End Function

        Private Shared Function SplitPatterns(pattern As String) As List(Of String)
            Dim res As New List(Of String)
            Dim cur As New Text.StringBuilder()
            Dim k = 0
            While k < pattern.Length
                Dim c = pattern(k)
                If c = "`"c AndAlso k + 1 < pattern.Length Then
                    cur.Append(c).Append(pattern(k + 1)) : k += 2 : Continue While
                End If
                If c = ","c Then res.Add(cur.ToString()) : cur.Clear() Else cur.Append(c)
                k += 1
            End While
            res.Add(cur.ToString())
            Return res
        End Function

        Private Shared Function PatternToRegex(p As String) As String
            Dim sb As New Text.StringBuilder("^")
            Dim k = 0
            While k < p.Length
                Dim c = p(k)
                Select Case c
                    Case "`"c
                        k += 1
                        If k < p.Length Then sb.Append(Text.RegularExpressions.Regex.Escape(p(k).ToString()))
                    Case "*"c : sb.Append(".*")
                    Case "?"c : sb.Append(".")
                    Case "#"c : sb.Append("[0-9]")
                    Case "@"c : sb.Append("[A-Za-z]")
                    Case "."c : sb.Append("[^A-Za-z0-9]")
                    Case "["c
                        Dim close = p.IndexOf("]"c, k + 1)
                        If close < 0 Then
                            sb.Append("\[")
                        Else
                            Dim body = p.Substring(k + 1, close - k - 1)
                            Dim neg = body.StartsWith("~")
                            If neg Then body = body.Substring(1)
                            sb.Append("[").Append(If(neg, "^", "")).Append(body.Replace("\", "\\").Replace("^", "\^").Replace("[", "\[")).Append("]")
                            k = close
                        End If
                    Case Else : sb.Append(Text.RegularExpressions.Regex.Escape(c.ToString()))
                End Select
                k += 1
            End While
            Return sb.Append("$").ToString()
        End Function
    End Class

End Namespace
