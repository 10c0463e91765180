' Stand-in for the CAD program's API (stubs/README.md): Editor (messages, prompts answered from HostInput,
' selection with filters, current view), prompt options and results, SelectionSet, SelectionFilter.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        None = 5000
        Other = 5028
        OK = 5100
        Keyword = -5005
        Cancel = -5002
        [Error] = -5001
    End Enum

    Partial Public Class PromptResult
        Friend Sub New(status As PromptStatus, Optional text As String = Nothing)
            Me.Status = status
            StringResult = text
        End Sub
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String
        Public Overrides Function ToString() As String
            Return Status.ToString() & If(StringResult Is Nothing, "", " " & StringResult)
        End Function
    End Class

    Partial Public Class PromptEntityResult
        Inherits PromptResult
        Friend Sub New(status As PromptStatus, id As ObjectId, picked As Point3d)
            MyBase.New(status)
            ObjectId = id
            PickedPoint = picked
        End Sub
        Public ReadOnly Property ObjectId As ObjectId
        Public ReadOnly Property PickedPoint As Point3d
    End Class

    Partial Public Class PromptSelectionResult
        Friend Sub New(status As PromptStatus, ss As SelectionSet)
            Me.Status = status
            Value = ss
        End Sub
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
    End Class

    Partial Public Class PromptOptions
        Public Sub New(message As String)
            Me.Message = message
        End Sub
        Public Property Message As String
    End Class

    Partial Public Class PromptEntityOptions
        Inherits PromptOptions
        Friend ReadOnly AllowedClasses As New List(Of KeyValuePair(Of Type, Boolean))
        Friend RejectMessage As String = vbLf & "Invalid object type."
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Property AllowNone As Boolean
        Public Property AllowObjectOnLockedLayer As Boolean
        Public Sub SetRejectMessage(message As String)
            RejectMessage = message
        End Sub
        ''' <summary>
        ''' This stub accepts the call at any time and falls back on a default reject message,
        ''' unlike AutoCAD, which throws when AddAllowedClass is called before SetRejectMessage.
        ''' </summary>
        Public Sub AddAllowedClass(type As Type, exactMatch As Boolean)
            AllowedClasses.Add(New KeyValuePair(Of Type, Boolean)(type, exactMatch))
        End Sub
    End Class

    Partial Public Class PromptSelectionOptions
        Public Property MessageForAdding As String = vbLf & "Select objects: "
    End Class

    Partial Public Class SelectedObject
        Public Sub New(id As ObjectId)
            ObjectId = id
        End Sub
        Public ReadOnly Property ObjectId As ObjectId
    End Class

    Partial Public Class SelectionSet
        Implements IEnumerable
        Private ReadOnly _items As List(Of SelectedObject)
        Friend Sub New(ids As IEnumerable(Of ObjectId))
            _items = ids.Select(Function(i) New SelectedObject(i)).ToList()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As SelectedObject
            Get
                Return _items(index)
            End Get
        End Property
        Public Function GetObjectIds() As ObjectId()
            Return _items.Select(Function(s) s.ObjectId).ToArray()
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    ' A list of DXF code/value pairs that all must match (codes 0 type, 2 block name, 6 linetype, 8 layer, 62 colour,
    ' 410 space, 1001 xdata application; -4 with <AND <OR <XOR <NOT ... > and relational operators).
    Partial Public Class SelectionFilter
        Private ReadOnly _values As TypedValue()
        Public Sub New(value As TypedValue())
            _values = If(value, New TypedValue() {})
        End Sub

        Friend Function Matches(ent As Entity) As Boolean
            Dim i = 0
            Return EvalList(ent, i, Nothing).All(Function(b) b)
        End Function

        Private Function EvalList(ent As Entity, ByRef i As Integer, closing As String) As List(Of Boolean)
            Dim res As New List(Of Boolean)
            While i < _values.Length
                Dim tv = _values(i)
                If tv.TypeCode = -4 Then
                    Dim op = CStr(tv.Value).Trim().ToUpperInvariant()
                    If op.StartsWith("<") AndAlso op.Length > 1 AndAlso Char.IsLetter(op(1)) Then
                        i += 1
                        Dim inner = EvalList(ent, i, op.Substring(1) & ">")
                        Select Case op
                            Case "<AND" : res.Add(inner.All(Function(b) b))
                            Case "<OR" : res.Add(inner.Any(Function(b) b))
                            Case "<XOR" : res.Add(inner.Where(Function(b) b).Count() = 1)
                            Case "<NOT" : res.Add(Not inner.All(Function(b) b))
                            Case Else : Throw New ArgumentException("unknown filter operator " & op)
                        End Select
                        Continue While
                    ElseIf op.EndsWith(">") AndAlso op.Length > 1 AndAlso Char.IsLetter(op(0)) Then
                        If op <> closing Then Throw New ArgumentException("unbalanced filter operator " & op)
                        i += 1
                        Return res
                    Else
                        i += 1
                        If i >= _values.Length Then Throw New ArgumentException("filter operator without operand")
                        res.Add(TestItem(ent, _values(i), op))
                        i += 1
                        Continue While
                    End If
                End If
                res.Add(TestItem(ent, tv, "="))
                i += 1
            End While
            If closing IsNot Nothing Then Throw New ArgumentException("filter operator not closed: " & closing)
            Return res
        End Function

        Private Shared Function TestItem(ent As Entity, tv As TypedValue, op As String) As Boolean
            Dim pattern = Convert.ToString(tv.Value, Globalization.CultureInfo.InvariantCulture)
            Select Case CInt(tv.TypeCode)
                Case 0 : Return TestText(Editor.DxfNameOf(ent), pattern, op)
                Case 2
                    If Not TypeOf ent Is BlockReference Then Return False
                    Dim o As Object = ent
                    Return TestText(CStr(o.Name), pattern, op)
                Case 6 : Return TestText(ent.Linetype, pattern, op)
                Case 8 : Return TestText(ent.Layer, pattern, op)
                Case 62 : Return TestNumber(CDbl(ent.ColorIndex), CDbl(tv.Value), op)
                Case 410 : Return TestText(Editor.SpaceNameOf(ent), pattern, op)
                Case 1001
                    Dim rb = ent.XData
                    If rb Is Nothing Then Return False
                    Return rb.AsArray().Any(Function(x) CInt(x.TypeCode) = 1001 AndAlso TestText(CStr(x.Value), pattern, op))
                Case Else
                    Throw New ArgumentException("selection filter code not supported by the stand-in: " & tv.TypeCode)
            End Select
        End Function

        Private Shared Function TestText(value As String, pattern As String, op As String) As Boolean
            Select Case op
                Case "=" : Return HostInput.WcMatch(value, pattern)
                Case "!=", "/=", "<>" : Return Not HostInput.WcMatch(value, pattern)
                Case "*" : Return True
                Case Else : Throw New ArgumentException("relational operator " & op & " on a text value")
            End Select
        End Function

        Private Shared Function TestNumber(v As Double, x As Double, op As String) As Boolean
            Select Case op
                Case "=" : Return v = x
                Case "!=", "/=", "<>" : Return v <> x
                Case "<" : Return v < x
                Case "<=" : Return v <= x
                Case ">" : Return v > x
                Case ">=" : Return v >= x
                Case "*" : Return True
                Case Else : Throw New ArgumentException("unknown relational operator " & op)
            End Select
        End Function
    End Class

    Partial Public NotInheritable Class Editor
        Private ReadOnly _doc As Document
        Private _view As ViewTableRecord

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        Public ReadOnly Property Document As Document
            Get
                Return _doc
            End Get
        End Property

        Public Event EnteringQuiescentState As EventHandler

        ' Called by the host when a command has ended and the program waits for the next one.
        Public Sub RaiseEnteringQuiescentState()
            RaiseEvent EnteringQuiescentState(Me, EventArgs.Empty)
        End Sub

        ' To standard output; CR and CRLF become line feeds.
        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            Dim t = If(message, "")
            If parameter IsNot Nothing AndAlso parameter.Length > 0 Then t = String.Format(Globalization.CultureInfo.InvariantCulture, t, parameter)
            Console.Write(t.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf))
            Console.Out.Flush()
        End Sub

        ' Shows the prompt and reads the answer; Nothing = cancelled (no more input or *Cancel*).
        Private Function Ask(message As String) As String
            WriteMessage(message)
            Dim line = HostInput.NextLine()
            If line Is Nothing OrElse line.Trim().Equals("*Cancel*", StringComparison.OrdinalIgnoreCase) Then
                Console.WriteLine("*Cancel*")
                Return Nothing
            End If
            Console.WriteLine(line)
            Return line.Trim()
        End Function

        Public Function GetEntity(message As String) As PromptEntityResult
            Return GetEntity(New PromptEntityOptions(message))
        End Function

        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Do
                Dim t = Ask(options.Message)
                If t Is Nothing Then Return New PromptEntityResult(PromptStatus.Cancel, ObjectId.Null, Point3d.Origin)
                If t = "" Then Return New PromptEntityResult(If(options.AllowNone, PromptStatus.None, PromptStatus.Error), ObjectId.Null, Point3d.Origin)
                Dim picked As Point3d
                Dim ent = PickOne(t, picked)
                If ent Is Nothing Then
                    WriteMessage(vbLf & "*Invalid selection*")
                    Continue Do
                End If
                If options.AllowedClasses.Count > 0 AndAlso Not options.AllowedClasses.Any(
                        Function(k) If(k.Value, ent.GetType() Is k.Key, k.Key.IsInstanceOfType(ent))) Then
                    WriteMessage(options.RejectMessage)
                    Continue Do
                End If
                If Not options.AllowObjectOnLockedLayer AndAlso IsOnLockedLayer(ent) Then
                    WriteMessage(vbLf & "The object is on a locked layer.")
                    Continue Do
                End If
                Return New PromptEntityResult(PromptStatus.OK, ent.ObjectId, picked)
            Loop
        End Function

        Public Function GetString(message As String) As PromptResult
            Dim t = Ask(message)
            If t Is Nothing Then Return New PromptResult(PromptStatus.Cancel)
            ' The whole trimmed line is returned, spaces included. AutoCAD's GetString(message)
            ' leaves AllowSpaces off, so a space there ends the answer like Enter.
            Return New PromptResult(PromptStatus.OK, t)
        End Function

        Public Function GetSelection() As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions(), Nothing)
        End Function
        Public Function GetSelection(filter As SelectionFilter) As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions(), filter)
        End Function
        Public Function GetSelection(options As PromptSelectionOptions) As PromptSelectionResult
            Return GetSelection(options, Nothing)
        End Function

        ' One answer line: handles, points (nearest entity), ALL or L (the last entity), separated by spaces.
        ' Objects that the filter rejects are left out; nothing selected gives Error.
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Dim t = Ask(options.MessageForAdding)
            If t Is Nothing Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
            Dim found As New List(Of Entity)
            For Each tok In t.Split(New Char() {" "c, vbTab(0), ";"c}, StringSplitOptions.RemoveEmptyEntries)
                Select Case tok.ToUpperInvariant()
                    Case "ALL"
                        found.AddRange(SpaceEntities(_doc.Database, True))
                    Case "L", "LAST"
                        Dim last = SpaceEntities(_doc.Database, False).LastOrDefault()
                        If last IsNot Nothing Then found.Add(last)
                    Case Else
                        Dim p As Point3d
                        Dim e = PickOne(tok, p)
                        If e Is Nothing Then WriteMessage(vbLf & "*Invalid selection*: " & tok) Else found.Add(e)
                End Select
            Next
            found = found.Distinct().Where(Function(e) filter Is Nothing OrElse filter.Matches(e)).ToList()
            WriteMessage(vbLf & found.Count & " found" & vbLf)
            If found.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(found.Select(Function(e) e.ObjectId)))
        End Function

        Public Function SelectAll() As PromptSelectionResult
            Return SelectAll(Nothing)
        End Function

        ' All entities of model space and the layouts that pass the filter; none gives Error.
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim found = SpaceEntities(_doc.Database, True).Where(Function(e) filter Is Nothing OrElse filter.Matches(e)).ToList()
            If found.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(found.Select(Function(e) e.ObjectId)))
        End Function

        ' A copy of the current view; the first time, the extents of model space.
        Public Function GetCurrentView() As ViewTableRecord
            If _view Is Nothing Then _view = ExtentsView()
            Return CopyView(_view)
        End Function

        Public Sub SetCurrentView(value As ViewTableRecord)
            _view = CopyView(value)
        End Sub

        ' Nothing is drawn by the stand-in; the windows get to process their pending messages.
        Public Sub UpdateScreen()
            System.Windows.Forms.Application.DoEvents()
        End Sub


        ' ---- helpers (also used by the selection filter) ----

        Private Shared Function CopyView(v As ViewTableRecord) As ViewTableRecord
            ' Only CenterPoint is copied, so the height, width and view direction given to
            ' SetCurrentView are dropped and GetCurrentView returns defaults for them. AutoCAD's
            ' current view keeps those values.
            Return New ViewTableRecord With {.CenterPoint = v.CenterPoint}
        End Function

        Friend Shared Function DxfNameOf(ent As DBObject) As String
            Dim c = ent.ObjectId.ObjectClass
            Return If(c Is Nothing, "", c.DxfName)
        End Function

        ' "Model" for model space, "Layout1", "Layout2"... for the paper spaces.
        Friend Shared Function SpaceNameOf(ent As DBObject) As String
            Dim owner = TryCast(ent.OwnerId.Obj, BlockTableRecord)
            If owner Is Nothing Then Return ""
            Dim n = owner.Name.ToUpperInvariant()
            If n = "*MODEL_SPACE" Then Return "Model"
            If n.StartsWith("*PAPER_SPACE") Then
                Dim k As Integer = 0
                Integer.TryParse(n.Substring(12), k)
                ' The name is built from the paper-space block name, whatever the layouts are
                ' actually called. For example, *PAPER_SPACE gives Layout1 and *PAPER_SPACE0 gives
                ' Layout2. AutoCAD's code 410 tests the layout's own name instead.
                Return "Layout" & If(n.Length = 12, 1, k + 2)
            End If
            Return ""
        End Function

        ' The entities (not erased) of model space, and of the paper spaces when withLayouts, by handle.
        Friend Shared Function SpaceEntities(db As Database, withLayouts As Boolean) As List(Of Entity)
            Return db.Objects.Values.OfType(Of Entity)().Where(
                Function(e)
                    If e.IsErased Then Return False
                    Dim s = SpaceNameOf(e)
                    Return s = "Model" OrElse (withLayouts AndAlso s <> "")
                End Function).OrderBy(Function(e) e.Handle.Value).ToList()
        End Function

        ' A handle (hex) of an entity in a space, or a point: the nearest entity of model space (the topmost when equal).
        Private Function PickOne(token As String, ByRef picked As Point3d) As Entity
            Dim p As Point3d
            If HostInput.TryParsePoint(token, p) Then
                picked = p
                ' Distance is not limited here, so a point picks the nearest entity however far
                ' away it is. AutoCAD only finds objects under the pickbox.
                Dim best As Entity = Nothing, bestD = Double.MaxValue
                For Each e In SpaceEntities(_doc.Database, False)
                    Dim d = DistanceTo(e, p)
                    If d <= bestD Then bestD = d : best = e
                Next
                Return If(bestD < Double.MaxValue, best, Nothing)
            End If
            Dim h As Long
            If Not Long.TryParse(token, Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, h) Then Return Nothing
            Dim o As DBObject = Nothing
            If Not _doc.Database.Objects.TryGetValue(h, o) Then Return Nothing
            Dim ent = TryCast(o, Entity)
            If ent Is Nothing OrElse ent.IsErased OrElse SpaceNameOf(ent) = "" Then Return Nothing
            picked = ReferencePoint(ent)
            Return ent
        End Function

        Private Shared Function DistanceTo(e As Entity, p As Point3d) As Double
            Dim o As Object = e
            If TypeOf e Is Curve Then
                Try
                    Dim c As Point3d = o.GetClosestPointTo(p, False)
                    Return c.DistanceTo(p)
                Catch ex As Exception
                End Try
            End If
            Try
                Dim ext As Extents3d = e.GeometricExtents
                Dim dx = Math.Max(0, Math.Max(ext.MinPoint.X - p.X, p.X - ext.MaxPoint.X))
                Dim dy = Math.Max(0, Math.Max(ext.MinPoint.Y - p.Y, p.Y - ext.MaxPoint.Y))
                Return Math.Sqrt(dx * dx + dy * dy)
            Catch ex As Exception
            End Try
            Try
                Dim q As Point3d = o.Position
                Return q.DistanceTo(p)
            Catch ex As Exception
            End Try
            Return Double.MaxValue
        End Function

        Private Shared Function ReferencePoint(e As Entity) As Point3d
            Dim o As Object = e
            Try
                Return CType(o.Position, Point3d)
            Catch ex As Exception
            End Try
            Try
                Return CType(o.StartPoint, Point3d)
            Catch ex As Exception
            End Try
            Return Point3d.Origin
        End Function

        Private Shared Function IsOnLockedLayer(e As Entity) As Boolean
            Try
                Dim layer As Object = e.LayerId.Obj
                Return layer IsNot Nothing AndAlso CBool(layer.IsLocked)
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Function ExtentsView() As ViewTableRecord
            Dim v As New ViewTableRecord With {.CenterPoint = New Point2d(0, 0)}
            Dim minX = Double.MaxValue, minY = Double.MaxValue, maxX = Double.MinValue, maxY = Double.MinValue
            For Each e In SpaceEntities(_doc.Database, False)
                Try
                    Dim ext As Extents3d = e.GeometricExtents
                    minX = Math.Min(minX, ext.MinPoint.X) : minY = Math.Min(minY, ext.MinPoint.Y)
                    maxX = Math.Max(maxX, ext.MaxPoint.X) : maxY = Math.Max(maxY, ext.MaxPoint.Y)
                Catch ex As Exception
                End Try
            Next
            If minX <= maxX Then
                v.CenterPoint = New Point2d((minX + maxX) / 2, (minY + maxY) / 2)
            End If
            Return v
        End Function
    End Class

End Namespace
