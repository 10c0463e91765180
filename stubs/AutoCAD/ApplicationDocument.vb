' Stand-in for the CAD program's API (stubs/README.md): Document (database, editor, lock, window, COM side) and DocumentLock.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.ApplicationServices

    Partial Public Class Document
        Private ReadOnly _db As Database
        Private ReadOnly _name As String
        Private _editor As Autodesk.AutoCAD.EditorInput.Editor
        Private _window As Autodesk.AutoCAD.Windows.Window
        Private _com As Autodesk.AutoCAD.Interop.AcadDocument
        Private _lockCount As Integer

        ''' <summary>
        ''' This stub has a public constructor that wraps any database under any name, which the
        ''' host uses to open drawings. The CAD program's API has no public Document constructor and
        ''' creates documents itself through its DocumentCollection.
        ''' </summary>
        Public Sub New(db As Database, name As String)
            _db = db
            _name = name
        End Sub

        Public ReadOnly Property Database As Database
            Get
                Return _db
            End Get
        End Property

        ' The full path of the drawing file.
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property IsActive As Boolean
            Get
                Return Core.Application.DocumentManager.MdiActiveDocument Is Me
            End Get
        End Property

        Public ReadOnly Property Editor As Autodesk.AutoCAD.EditorInput.Editor
            Get
                If _editor Is Nothing Then _editor = New Autodesk.AutoCAD.EditorInput.Editor(Me)
                Return _editor
            End Get
        End Property

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return _db.TransactionManager
            End Get
        End Property

        Public ReadOnly Property Window As Autodesk.AutoCAD.Windows.Window
            Get
                If _window Is Nothing Then
                    _window = New Autodesk.AutoCAD.Windows.Window()
                    _window.Text = IO.Path.GetFileName(_name)
                End If
                Return _window
            End Get
        End Property

        ' The COM-side document (Autodesk.AutoCAD.Interop.AcadDocument).
        Public Function GetAcadDocument() As Object
            Return AcadDocument
        End Function

        Public ReadOnly Property AcadDocument As Object
            Get
                If _com Is Nothing Then _com = New Autodesk.AutoCAD.Interop.AcadDocument(Me)
                Return _com
            End Get
        End Property

        ' Locks are counted; the document is locked while at least one lock is not disposed.
        Public Function LockDocument() As DocumentLock
            _lockCount += 1
            Return New DocumentLock(Me)
        End Function

        Public ReadOnly Property IsLocked As Boolean
            Get
                Return _lockCount > 0
            End Get
        End Property

        Friend Sub Unlock()
            If _lockCount > 0 Then _lockCount -= 1
        End Sub

        Public Overrides Function ToString() As String
            Return _name
        End Function
    End Class

    Partial Public NotInheritable Class DocumentLock
        Implements IDisposable
        Private _doc As Document

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _doc IsNot Nothing Then
                _doc.Unlock()
                _doc = Nothing
            End If
        End Sub
    End Class

End Namespace
