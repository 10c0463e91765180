' Stand-in for the CAD program's API (stubs/README.md): Application / Core.Application (documents, system
' variables, version, main window, Idle and BeginQuit), DocumentCollection and its events, Internal.Utils.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Partial Public Class Application
        Protected Sub New()
        End Sub

        Private Shared _docs As DocumentCollection
        Private Shared _main As Autodesk.AutoCAD.Windows.Window
        Private Shared ReadOnly _readOnlyVars As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"_PKSER", "ACADVER", "DWGNAME", "DWGPREFIX", "PRODUCT"}
        Private Shared ReadOnly _sysVars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"ATTDIA", 0S}, {"ATTREQ", 1S}, {"INSUNITS", 6S}, {"FILEDIA", 1S}, {"OSMODE", 4133S}, {"CMDECHO", 1S},
            {"PICKFIRST", 1S}, {"TILEMODE", 1S}, {"CVPORT", 2S}, {"VIEWTWIST", 0.0}, {"EXPERT", 0S}, {"ORTHOMODE", 0S},
            {"_PKSER", "000-00000000"}, {"ACADVER", "24.1s (stand-in)"}, {"PRODUCT", "AutoCAD"}}

        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                If _docs Is Nothing Then _docs = New DocumentCollection()
                Return _docs
            End Get
        End Property

        ' Release 24.1 (the 2021 generation of the CAD program).
        Public Shared ReadOnly Property Version As System.Version
            Get
                Return New System.Version(24, 1, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property MainWindow As Autodesk.AutoCAD.Windows.Window
            Get
                If _main Is Nothing Then _main = New Autodesk.AutoCAD.Windows.Window()
                Return _main
            End Get
        End Property

        Public Shared Event Idle As EventHandler
        Public Shared Event BeginQuit As EventHandler

        ' Called by the host when it has nothing to do (after each command).
        Public Shared Sub RaiseIdle()
            RaiseEvent Idle(Nothing, EventArgs.Empty)
        End Sub
        ' Called by the host when the program is about to end.
        Public Shared Sub RaiseBeginQuit()
            RaiseEvent BeginQuit(Nothing, EventArgs.Empty)
        End Sub

        ' Unknown names throw ArgumentException, as the CAD program does.
        Public Shared Function GetSystemVariable(name As String) As Object
            Dim doc = DocumentManager.MdiActiveDocument
            Select Case name.ToUpperInvariant()
                Case "DWGNAME" : Return If(doc Is Nothing, "Drawing1.dwg", IO.Path.GetFileName(doc.Name))
                Case "DWGPREFIX" : Return If(doc Is Nothing, "", IO.Path.GetDirectoryName(IO.Path.GetFullPath(doc.Name)) & IO.Path.DirectorySeparatorChar)
            End Select
            Dim v As Object = Nothing
            If Not _sysVars.TryGetValue(name, v) Then Throw New ArgumentException("eInvalidInput: unknown system variable " & name)
            Return v
        End Function

        ' The value is converted to the variable's type (Short, Double or String).
        Public Shared Sub SetSystemVariable(name As String, value As Object)
            If _readOnlyVars.Contains(name) Then Throw New InvalidOperationException("eIsWriteProtected: " & name)
            Dim old As Object = Nothing
            If Not _sysVars.TryGetValue(name, old) Then Throw New ArgumentException("eInvalidInput: unknown system variable " & name)
            _sysVars(name) = Convert.ChangeType(value, old.GetType(), Globalization.CultureInfo.InvariantCulture)
        End Sub

    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

    ' The same shared members under the older name.
    Partial Public Class Application
        Inherits Core.Application
        Protected Sub New()
        End Sub
    End Class

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs
        Public Sub New(doc As Document)
            Document = doc
        End Sub
        Public ReadOnly Property Document As Document
    End Class

    Public Delegate Sub DocumentCollectionEventHandler(sender As Object, e As DocumentCollectionEventArgs)

    Partial Public Class DocumentCollection
        Implements IEnumerable

        Private ReadOnly _docs As New List(Of Document)
        Private _active As Document

        Friend Sub New()
        End Sub

        Public Event DocumentBecameCurrent As DocumentCollectionEventHandler

        Public ReadOnly Property Count As Integer
            Get
                Return _docs.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _docs.ToList().GetEnumerator()
        End Function

        ' Setting it makes the document current: DocumentBecameCurrent.
        Public Property MdiActiveDocument As Document
            Get
                Return _active
            End Get
            Set(value As Document)
                If value Is _active Then Return
                If value IsNot Nothing AndAlso Not _docs.Contains(value) Then Throw New ArgumentException("the document is not open")
                _active = value
                If value IsNot Nothing Then
                    HostApplicationServices.WorkingDatabase = value.Database
                    RaiseEvent DocumentBecameCurrent(Me, New DocumentCollectionEventArgs(value))
                End If
            End Set
        End Property

        ' Opens a drawing file as a new document and makes it current.
        Public Function Open(fileName As String) As Document
            Dim db As New Database(False, True)
            db.ReadDwgFile(fileName, IO.FileShare.ReadWrite, True, "")
            Return AddDocument(New Document(db, fileName))
        End Function

        ' A new empty drawing (named DrawingN.dwg in the working folder) made current.
        Public Function Add() As Document
            Dim db As New Database(True, False)
            Dim n = 1
            While _docs.Any(Function(d) IO.Path.GetFileName(d.Name).Equals("Drawing" & n & ".dwg", StringComparison.OrdinalIgnoreCase))
                n += 1
            End While
            Return AddDocument(New Document(db, IO.Path.Combine(Environment.CurrentDirectory, "Drawing" & n & ".dwg")))
        End Function

        ' Adds a document for a database that is already loaded and makes it current.
        Public Function AddDocument(doc As Document) As Document
            _docs.Add(doc)
            MdiActiveDocument = doc
            Return doc
        End Function

        ' Closes the document without saving; the next open document becomes current.
        Public Sub CloseDocument(doc As Document)
            If Not _docs.Contains(doc) Then Return
            _docs.Remove(doc)
            If doc Is _active Then
                _active = Nothing
                If _docs.Count > 0 Then MdiActiveDocument = _docs(_docs.Count - 1)
            End If
            doc.Database.Dispose()
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Internal

    Public NotInheritable Class Utils
        Private Sub New()
        End Sub

        ' Shows the empty command prompt again after a command that ran from a palette.
        Public Shared Sub PostCommandPrompt()
            Console.WriteLine()
            Console.WriteLine("Command:")
        End Sub
    End Class

End Namespace
