' Stand-in for the CAD program's API (stubs/README.md): the COM side that the plug-in uses
' (Autodesk.AutoCAD.Interop.AcadDocument.SendCommand, ModelSpace.InsertBlock, Interop.Common.AcadBlockReference).
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.Interop

    Partial Public Class AcadDocument
        Private ReadOnly _doc As Document
        Private _db As AcadDatabase

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        Public ReadOnly Property Document As Document
            Get
                Return _doc
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return IO.Path.GetFileName(_doc.Name)
            End Get
        End Property

        Public ReadOnly Property Database As AcadDatabase
            Get
                If _db Is Nothing Then _db = New AcadDatabase(_doc)
                Return _db
            End Get
        End Property

        ' The text goes to the command queue of the host and runs after the current command,
        ' each CR or LF ending one input (command name or prompt answer).
        Public Sub SendCommand(command As String)
            Autodesk.AutoCAD.EditorInput.HostInput.PostCommand(command)
        End Sub
    End Class

    Partial Public Class AcadDatabase
        Private ReadOnly _doc As Document
        Friend Sub New(doc As Document)
            _doc = doc
        End Sub
        Public ReadOnly Property ModelSpace As AcadModelSpace
            Get
                Return New AcadModelSpace(_doc)
            End Get
        End Property
    End Class

    Partial Public Class AcadModelSpace
        Private ReadOnly _doc As Document
        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        ' Name: a block of the drawing, or a drawing file whose model space becomes the block (named after the file).
        Public Function InsertBlock(InsertionPoint As Object, Name As String, Xscale As Double, Yscale As Double, ZScale As Double,
                                    Rotation As Double, Optional Password As Object = Nothing) As Autodesk.AutoCAD.Interop.Common.AcadBlockReference
            Dim p = CType(InsertionPoint, Double())
            Dim pt As New Point3d(p(0), p(1), If(p.Length > 2, p(2), 0.0))
            Dim id = BlockInserter.Insert(_doc, Name, pt, Xscale, Yscale, ZScale, Rotation, Nothing)
            Return New Autodesk.AutoCAD.Interop.Common.AcadBlockReference(id)
        End Function
    End Class

    ' Shared by the COM InsertBlock and the host's INSERT command.
    Public NotInheritable Class BlockInserter
        Private Sub New()
        End Sub

        ' The drawing file for a block name: the name itself when it is a path, else <name>.dwg in the
        ' drawing's folder or the working folder. Nothing when there is none.
        Public Shared Function FindBlockFile(doc As Document, nameOrPath As String) As String
            Dim n = nameOrPath.Trim().Trim(""""c)
            Dim candidates As New List(Of String)
            If n.EndsWith(".dwg", StringComparison.OrdinalIgnoreCase) Then candidates.Add(n) Else candidates.Add(n & ".dwg")
            If Not IO.Path.IsPathRooted(candidates(0)) Then
                Dim rel = candidates(0)
                candidates.Clear()
                If doc IsNot Nothing AndAlso Not String.IsNullOrEmpty(doc.Name) Then candidates.Add(IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(doc.Name)), rel))
                candidates.Add(IO.Path.Combine(Environment.CurrentDirectory, rel))
            End If
            ' backslash paths also where the file system has slashes only
            Return candidates.SelectMany(Function(f) {f, f.Replace("\", "/")}).FirstOrDefault(Function(f) IO.File.Exists(f))
        End Function

        ' Inserts a reference of the block (defined from the file if it is not in the drawing yet) into model space,
        ' with its attributes; attributeValue(tag, prompt, default) gives each value (Nothing: the default).
        Public Shared Function Insert(doc As Document, nameOrPath As String, position As Point3d, sx As Double, sy As Double, sz As Double,
                                      rotation As Double, attributeValue As Func(Of String, String, String, String)) As ObjectId
            Dim db = doc.Database
            Dim n = nameOrPath.Trim().Trim(""""c)
            Dim isPath = n.EndsWith(".dwg", StringComparison.OrdinalIgnoreCase) OrElse n.Contains("\") OrElse n.Contains("/")
            Dim blockName = If(isPath, IO.Path.GetFileNameWithoutExtension(n.Replace("\", "/").Split("/"c).Last()), n)
            Using tr = db.TransactionManager.StartTransaction()
                Dim bt = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                If Not bt.Has(blockName) Then
                    Dim file = FindBlockFile(doc, n)
                    If file Is Nothing Then Throw New ArgumentException("block or drawing file not found: " & n)
                    Using src As New Database(False, True)
                        src.ReadDwgFile(file, IO.FileShare.Read, True, "")
                        db.Insert(blockName, src, False)
                    End Using
                End If
                Dim btrId = bt(blockName)
                Dim br As New BlockReference(position, btrId)
                br.ScaleFactors = New Scale3d(sx, sy, sz)
                br.Rotation = rotation
                br.SetDatabaseDefaults(db)
                Dim ms = CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)
                Dim id = ms.AppendEntity(br)
                tr.AddNewlyCreatedDBObject(br, True)
                Dim btr = CType(tr.GetObject(btrId, OpenMode.ForRead), BlockTableRecord)
                For Each subId As ObjectId In btr
                    Dim ad = TryCast(tr.GetObject(subId, OpenMode.ForRead), AttributeDefinition)
                    If ad Is Nothing Then Continue For
                    If ad.Constant Then Continue For
                    Dim ar As New AttributeReference()
                    ar.SetAttributeFromBlock(ad, br.BlockTransform)
                    If attributeValue IsNot Nothing Then
                        Dim v = attributeValue(ad.Tag, ad.Tag, ad.TextString)
                        If v IsNot Nothing Then ar.TextString = v
                    End If
                    br.AttributeCollection.AppendAttribute(ar)
                    tr.AddNewlyCreatedDBObject(ar, True)
                Next
                tr.Commit()
                Return id
            End Using
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Interop.Common

    Partial Public Class AcadBlockReference
        Private ReadOnly _id As ObjectId
        Friend Sub New(id As ObjectId)
            _id = id
        End Sub

        ' Hexadecimal, without prefix.
        Public ReadOnly Property Handle As String
            Get
                Return _id.Handle.Value.ToString("X")
            End Get
        End Property

        Public Sub Delete()
            Using tr = _id.Database.TransactionManager.StartTransaction()
                tr.GetObject(_id, OpenMode.ForWrite).Erase()
                tr.Commit()
            End Using
        End Sub
    End Class

End Namespace
