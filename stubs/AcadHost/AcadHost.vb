' Stand-in for the CAD program (stubs/README.md): the host example program. It does the CAD program's part and no more:
' opens a drawing, loads the plug-in, calls IExtensionApplication.Initialize, registers the [CommandMethod]s, runs
' command lines from standard input or a script file, runs the commands the plug-in sends (-INSERT ...), fires
' EnteringQuiescentState and Idle after each command and saves the drawing when the input ends.
'
'   xvfb-run -a mono AcadHost.exe <plugin.dll> <drawing> [script] [-o <output drawing>] [--no-save]
'
' Input, one line each: at the command prompt a command name (case-insensitive, leading "_" and "." ignored; lines
' starting with ";" and empty lines are skipped); while a prompt waits, its answer: entity = handle (hex) or point
' "x,y" (nearest entity); selection = handles, points, ALL or L separated by spaces; point = "x,y[,z]"; empty line =
' Enter; "*Cancel*" cancels; at the end of the input every waiting prompt is cancelled.
' The drawing is saved to <drawing>.out (or the -o path): the input drawing stays as it was.
' Built-in commands: -INSERT/INSERT, OPEN, NEW, SWITCHDOC (make another open drawing current), CLOSE, SAVE/QSAVE,
' SAVEAS, QUIT/EXIT.
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Public Class AcadHost

    Public Class LoadResult
        Public Assembly As Assembly
        Public Applications As New List(Of IExtensionApplication)
        Public Initialized As Boolean
        Public ErrorMessage As String
    End Class

    Public Class CommandInfo
        Public Name As String
        Public Method As MethodInfo
        Public Attribute As CommandMethodAttribute
    End Class

    Public Shared ReadOnly Commands As New Dictionary(Of String, CommandInfo)(StringComparer.OrdinalIgnoreCase)
    Public Shared ReadOnly LoadedApplications As New List(Of IExtensionApplication)
    Private Shared ReadOnly _instances As New Dictionary(Of Document, Dictionary(Of Type, Object))
    Private Shared ReadOnly _outputs As New Dictionary(Of Document, String)
    Private Shared _quit As Boolean

    ' When set, every drawing is saved here instead of <drawing>.out.
    Public Shared Property OutputPath As String

    Public Shared ReadOnly Property Document As Document
        Get
            Return AcApp.DocumentManager.MdiActiveDocument
        End Get
    End Property

    <STAThread>
    Public Shared Function Main(args As String()) As Integer
        Dim positional As New List(Of String)
        Dim save = True
        Dim k = 0
        While k < args.Length
            Select Case args(k)
                Case "-o" : k += 1 : OutputPath = args(k)
                Case "--no-save" : save = False
                Case Else : positional.Add(args(k))
            End Select
            k += 1
        End While
        If positional.Count < 2 Then
            Console.Error.WriteLine("usage: mono AcadHost.exe <plugin.dll> <drawing> [script] [-o <output drawing>] [--no-save]")
            Return 2
        End If
        System.Windows.Forms.Application.EnableVisualStyles()
        Dim reader As IO.TextReader = If(positional.Count > 2, New IO.StreamReader(positional(2)), Console.In)
        HostInput.LineSource = Function() reader.ReadLine()
        OpenDrawing(positional(1))
        Dim res = LoadPlugin(positional(0))
        RegisterCommands(res.Assembly)
        FireIdle()
        Run()
        If save Then
            Try
                SaveAll()
            Catch ex As System.Exception
                Console.WriteLine("Save failed: " & ex.Message)
            End Try
        End If
        Quit()
        Return 0
    End Function

    ' The installation's product key (HKLM\<MachineRegistryProductRootKey>, ProductName) that plug-ins read.
    Public Shared Sub RegisterProduct()
        Try
            Using k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(HostApplicationServices.Current.MachineRegistryProductRootKey)
                If k.GetValue("ProductName") Is Nothing Then k.SetValue("ProductName", "AutoCAD")
            End Using
        Catch ex As System.Exception
            Console.WriteLine("Product registry key not written: " & ex.Message)
        End Try
    End Sub

    ' Opens the drawing (a new empty one when the file does not exist) as the current document.
    Public Shared Function OpenDrawing(path As String) As Document
        Dim full = IO.Path.GetFullPath(path)
        Dim doc As Document
        If IO.File.Exists(full) Then
            doc = AcApp.DocumentManager.Open(full)
        Else
            Console.WriteLine("Drawing " & full & " not found, starting a new drawing.")
            doc = AcApp.DocumentManager.AddDocument(New Document(New Database(True, False), full))
        End If
        Console.WriteLine("Opened " & doc.Name)
        Return doc
    End Function

    ' Loads the plug-in and calls Initialize of each class implementing IExtensionApplication. An exception
    ' there fails the load, and its message is printed as the CAD program shows it.
    Public Shared Function LoadPlugin(path As String) As LoadResult
        RegisterProduct()
        Dim folder = IO.Path.GetDirectoryName(IO.Path.GetFullPath(path))
        ' the plug-in's references: the assemblies already loaded (the stand-in), else from the plug-in's folder
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender, e)
                Dim simple = New AssemblyName(e.Name).Name
                Dim loaded = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(a) a.GetName().Name = simple)
                If loaded IsNot Nothing Then Return loaded
                Dim f = IO.Path.Combine(folder, simple & ".dll")
                Return If(IO.File.Exists(f), Assembly.LoadFrom(f), Nothing)
            End Function
        Dim res As New LoadResult With {.Assembly = Assembly.LoadFrom(IO.Path.GetFullPath(path)), .Initialized = True}
        PrepareSettings(res.Assembly)
        For Each t In LoadableTypes(res.Assembly).Where(Function(x) GetType(IExtensionApplication).IsAssignableFrom(x) AndAlso Not x.IsAbstract AndAlso Not x.IsInterface)
            Dim app = CType(Activator.CreateInstance(t), IExtensionApplication)
            Try
                app.Initialize()
                res.Applications.Add(app)
                LoadedApplications.Add(app)
            Catch ex As System.Exception
                res.Initialized = False
                res.ErrorMessage = ex.Message
                Console.WriteLine()
                Console.WriteLine("Cannot load assembly. Error details: " & ex.GetType().FullName & ": " & ex.Message)
            End Try
        Next
        System.Windows.Forms.Application.DoEvents()
        Return res
    End Function

    ' Mono's settings provider writes a setting that still holds its default value as an empty value on Save,
    ' so the next start would read empty names. Assigning each setting of the plug-in once makes Save write it.
    Public Shared Sub PrepareSettings(asm As Assembly)
        For Each t In LoadableTypes(asm).Where(Function(x) GetType(System.Configuration.ApplicationSettingsBase).IsAssignableFrom(x))
            Dim p = t.GetProperty("Default", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
            Dim s = TryCast(p?.GetValue(Nothing), System.Configuration.ApplicationSettingsBase)
            If s Is Nothing Then Continue For
            For Each sp As System.Configuration.SettingsProperty In s.Properties
                s(sp.Name) = s(sp.Name)
            Next
        Next
    End Sub

    ' Registers every [CommandMethod] (public, instance or shared) of the assembly; returns how many.
    Public Shared Function RegisterCommands(asm As Assembly) As Integer
        Dim n = 0
        For Each t In LoadableTypes(asm)
            For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
                For Each a In m.GetCustomAttributes(GetType(CommandMethodAttribute), False).Cast(Of CommandMethodAttribute)()
                    Commands(a.GlobalName) = New CommandInfo With {.Name = a.GlobalName, .Method = m, .Attribute = a}
                    n += 1
                Next
            Next
        Next
        Return n
    End Function

    Private Shared Function LoadableTypes(asm As Assembly) As IEnumerable(Of Type)
        Try
            Return asm.GetTypes()
        Catch ex As ReflectionTypeLoadException
            Return ex.Types.Where(Function(x) x IsNot Nothing)
        End Try
    End Function

    Public Shared Sub Feed(ParamArray answers As String())
        HostInput.Feed(answers)
    End Sub

    ' The command loop: reads command lines until the input ends or QUIT.
    Public Shared Sub Run()
        _quit = False
        While Not _quit
            Console.Write(vbLf & "Command: ")
            Dim line = HostInput.NextLine()
            If line Is Nothing Then Console.WriteLine() : Exit While
            Console.WriteLine(line)
            line = line.Trim()
            If line = "" OrElse line.StartsWith(";") Then Continue While
            RunCommand(line)
        End While
    End Sub

    ' Runs a command, then (FireIdle) what it sent to the command line, then EnteringQuiescentState and Idle.
    ' Returns False for an unknown command.
    Public Shared Function RunCommand(name As String) As Boolean
        Dim known = RunOne(name)
        FireIdle()
        Return known
    End Function

    ' Runs the inputs sent to the command line (AcadDocument.SendCommand): the first is a command, the rest
    ' answer its prompts (and then the following prompts read the normal input).
    Public Shared Sub RunPostedCommands()
        Dim posted = HostInput.TakePostedInputs()
        While posted.Count > 0
            HostInput.FeedFront(posted.Skip(1))
            Console.WriteLine(vbLf & "Command: " & posted(0))
            If posted(0).Trim() <> "" Then RunOne(posted(0))
            posted = HostInput.TakePostedInputs()
        End While
    End Sub

    Private Shared Function RunOne(name As String) As Boolean
        Try
            Return RunOneUnguarded(name)
        Catch ex As System.Exception
            Console.WriteLine(vbLf & "Error in " & name & ": " & ex.GetType().FullName & ": " & ex.Message)
            Return True
        End Try
    End Function

    Private Shared Function RunOneUnguarded(name As String) As Boolean
        Dim n = name.Trim().TrimStart("_"c, "."c).TrimStart("_"c)
        Dim doc = Document
        Select Case n.ToUpperInvariant()
            Case "-INSERT", "INSERT" : CmdInsert() : Return True
            Case "OPEN" : CmdOpen() : Return True
            Case "NEW" : AcApp.DocumentManager.Add() : Return True
            Case "SWITCHDOC" : CmdSwitchDoc() : Return True
            Case "CLOSE" : If doc IsNot Nothing Then AcApp.DocumentManager.CloseDocument(doc)
                Return True
            Case "SAVE", "QSAVE" : If doc IsNot Nothing Then Save(doc)
                Return True
            Case "SAVEAS"
                Dim r = doc.Editor.GetString(vbLf & "Save drawing as: ")
                If r.Status = PromptStatus.OK AndAlso r.StringResult <> "" Then Save(doc, r.StringResult.Trim(""""c))
                Return True
            Case "QUIT", "EXIT" : _quit = True : Return True
        End Select
        Dim info As CommandInfo = Nothing
        If Not Commands.TryGetValue(n, info) Then
            Console.WriteLine("Unknown command """ & n.ToUpperInvariant() & """.  Press F1 for help.")
            Return False
        End If
        ' Commands without the Session flag run in the document's context, which the CAD program locks.
        Dim lck As DocumentLock = Nothing
        If doc IsNot Nothing AndAlso (info.Attribute.Flags And CommandFlags.Session) = 0 Then lck = doc.LockDocument()
        Try
            info.Method.Invoke(If(info.Method.IsStatic, Nothing, InstanceFor(doc, info.Method.DeclaringType)), Nothing)
        Catch ex As TargetInvocationException
            Dim inner = If(ex.InnerException, ex)
            Console.WriteLine(vbLf & "Unhandled exception in command " & info.Name & ": " & inner.GetType().FullName & ": " & inner.Message)
        Finally
            If lck IsNot Nothing Then lck.Dispose()
        End Try
        System.Windows.Forms.Application.DoEvents()
        Return True
    End Function

    ' One instance of a command class per document, as the CAD program keeps them.
    Private Shared Function InstanceFor(doc As Document, t As Type) As Object
        Dim perDoc As Dictionary(Of Type, Object) = Nothing
        If Not _instances.TryGetValue(doc, perDoc) Then perDoc = New Dictionary(Of Type, Object) : _instances(doc) = perDoc
        Dim o As Object = Nothing
        If Not perDoc.TryGetValue(t, o) Then o = Activator.CreateInstance(t) : perDoc(t) = o
        Return o
    End Function

    ' The program goes idle: first the commands sent to the command line run, then the current editor
    ' enters the quiescent state and Application.Idle fires (again while the handlers send commands).
    Public Shared Sub FireIdle()
        For round = 1 To 20
            System.Windows.Forms.Application.DoEvents()
            RunPostedCommands()
            If Document IsNot Nothing Then Document.Editor.RaiseEnteringQuiescentState()
            AcApp.RaiseIdle()
            System.Windows.Forms.Application.DoEvents()
            If Not HostInput.HasPostedCommands Then Exit For
        Next
    End Sub

    ' -INSERT: block name or drawing file, insertion point (options S scale, R rotation before it), then the
    ' scale and rotation not given yet, then the attribute values when ATTREQ is 1.
    Private Shared Sub CmdInsert()
        Dim doc = Document
        Dim ed = doc.Editor
        Dim r = ed.GetString(vbLf & "Enter block name or [?]: ")
        If r.Status <> PromptStatus.OK OrElse r.StringResult.Trim(""""c) = "" Then Return
        Dim name = r.StringResult.Trim().Trim(""""c)
        If Not BlockExists(doc, name) AndAlso Autodesk.AutoCAD.Interop.BlockInserter.FindBlockFile(doc, name) Is Nothing Then
            ed.WriteMessage(vbLf & "Cannot find file """ & name & """." & vbLf)
            Return
        End If
        Dim scale As Double = 1, rot As Double = 0, scaleGiven = False, rotGiven = False
        Dim pt As Point3d
        Do
            r = ed.GetString(vbLf & "Specify insertion point or [Basepoint/Scale/X/Y/Z/Rotate]: ")
            If r.Status <> PromptStatus.OK Then Return
            Dim kw = r.StringResult.Trim().TrimStart("_"c).ToUpperInvariant()
            If HostInput.TryParsePoint(kw, pt) Then Exit Do
            If kw = "S" OrElse kw = "SCALE" Then
                If Not AskDouble(ed, vbLf & "Specify scale factor for XYZ axes <1>: ", 1, scale) Then Return
                scaleGiven = True
            ElseIf kw = "R" OrElse kw = "ROTATE" Then
                If Not AskDouble(ed, vbLf & "Specify rotation angle <0>: ", 0, rot) Then Return
                rotGiven = True
            Else
                ed.WriteMessage(vbLf & "Point or option keyword required.")
            End If
        Loop
        Dim sx = scale, sy = scale
        If Not scaleGiven Then
            If Not AskDouble(ed, vbLf & "Enter X scale factor, specify opposite corner, or [Corner/XYZ] <1>: ", 1, sx) Then Return
            If Not AskDouble(ed, vbLf & "Enter Y scale factor <use X scale factor>: ", sx, sy) Then Return
            scale = sx
        End If
        If Not rotGiven AndAlso Not AskDouble(ed, vbLf & "Specify rotation angle <0>: ", 0, rot) Then Return
        Dim askAttributes = CInt(AcApp.GetSystemVariable("ATTREQ")) = 1
        Dim values As Func(Of String, String, String, String) =
            Function(tag, prompt, def)
                If Not askAttributes Then Return Nothing
                Dim a = ed.GetString(vbLf & If(String.IsNullOrEmpty(prompt), tag, prompt) & " <" & def & ">: ")
                If a.Status <> PromptStatus.OK OrElse a.StringResult = "" Then Return Nothing
                Return a.StringResult
            End Function
        Try
            Autodesk.AutoCAD.Interop.BlockInserter.Insert(doc, name, pt, sx, sy, If(scaleGiven, scale, sx), rot * Math.PI / 180.0, values)
        Catch ex As System.Exception
            ed.WriteMessage(vbLf & "INSERT failed: " & ex.Message & vbLf)
        End Try
    End Sub

    Private Shared Function BlockExists(doc As Document, name As String) As Boolean
        Using tr = doc.Database.TransactionManager.StartTransaction()
            Dim bt = CType(tr.GetObject(doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
            Return bt.Has(name)
        End Using
    End Function

    ' Enter gives the default; False when cancelled.
    Private Shared Function AskDouble(ed As Editor, prompt As String, def As Double, ByRef value As Double) As Boolean
        Do
            Dim r = ed.GetString(prompt)
            If r.Status <> PromptStatus.OK Then Return False
            If r.StringResult = "" Then value = def : Return True
            If Double.TryParse(r.StringResult, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then Return True
            ed.WriteMessage(vbLf & "Requires numeric value.")
        Loop
    End Function

    Private Shared Sub CmdOpen()
        Dim r = If(Document IsNot Nothing, Document.Editor.GetString(vbLf & "Enter name of drawing to open: "), Nothing)
        If r Is Nothing OrElse r.Status <> PromptStatus.OK OrElse r.StringResult = "" Then Return
        OpenDrawing(r.StringResult.Trim(""""c))
    End Sub

    ' Makes another open drawing current (by number 1.. or file name), as clicking its tab does.
    Private Shared Sub CmdSwitchDoc()
        Dim docs = AcApp.DocumentManager.Cast(Of Document)().ToList()
        For i = 0 To docs.Count - 1
            Console.WriteLine("  " & (i + 1) & ": " & docs(i).Name & If(docs(i).IsActive, " (current)", ""))
        Next
        Dim r = Document.Editor.GetString(vbLf & "Drawing number or name: ")
        If r.Status <> PromptStatus.OK OrElse r.StringResult = "" Then Return
        Dim idx As Integer
        Dim target = If(Integer.TryParse(r.StringResult, idx) AndAlso idx >= 1 AndAlso idx <= docs.Count, docs(idx - 1),
                        docs.FirstOrDefault(Function(d) IO.Path.GetFileName(d.Name).Equals(r.StringResult, StringComparison.OrdinalIgnoreCase) OrElse d.Name = r.StringResult))
        If target Is Nothing Then Console.WriteLine("No such drawing.") Else ActivateDocument(target)
    End Sub

    Public Shared Sub ActivateDocument(doc As Document)
        AcApp.DocumentManager.MdiActiveDocument = doc
    End Sub

    ' Saves the drawing: to the given path, else OutputPath, else <drawing>.out.
    Public Shared Function Save(Optional doc As Document = Nothing, Optional path As String = Nothing) As String
        If doc Is Nothing Then doc = Document
        If path Is Nothing Then path = If(OutputPath, doc.Name & ".out")
        SaveDatabase(doc.Database, path)
        Console.WriteLine(vbLf & "Saved " & path)
        Return path
    End Function

    Public Shared Sub SaveAll()
        For Each d In AcApp.DocumentManager.Cast(Of Document)().ToList()
            Save(d)
        Next
    End Sub

    ' Database.SaveAs(fileName, version): the version is the newest the stand-in knows.
    Private Shared Sub SaveDatabase(db As Database, path As String)
        Dim m = GetType(Database).GetMethods().Where(Function(x) x.Name = "SaveAs" AndAlso x.GetParameters().Length >= 1 AndAlso x.GetParameters()(0).ParameterType Is GetType(String)).
            OrderBy(Function(x) x.GetParameters().Length).FirstOrDefault()
        If m Is Nothing Then Throw New InvalidOperationException("Database.SaveAs is missing")
        Dim ps = m.GetParameters()
        Dim a(ps.Length - 1) As Object
        a(0) = path
        For i = 1 To ps.Length - 1
            Dim pt = ps(i).ParameterType
            If ps(i).HasDefaultValue Then
                a(i) = ps(i).DefaultValue
            ElseIf pt.IsEnum Then
                Dim vals = [Enum].GetValues(pt)
                a(i) = If([Enum].IsDefined(pt, "Current"), [Enum].Parse(pt, "Current"), vals.GetValue(vals.Length - 1))
            ElseIf pt.IsValueType Then
                a(i) = Activator.CreateInstance(pt)
            End If
        Next
        Try
            m.Invoke(db, a)
        Catch ex As TargetInvocationException
            Throw If(ex.InnerException, ex)
        End Try
    End Sub

    ' The end: BeginQuit, then Terminate of the loaded applications.
    Public Shared Sub Quit()
        AcApp.RaiseBeginQuit()
        For Each app In LoadedApplications
            Try
                app.Terminate()
            Catch ex As System.Exception
                Console.WriteLine("Terminate failed: " & ex.Message)
            End Try
        Next
        LoadedApplications.Clear()
        System.Windows.Forms.Application.DoEvents()
    End Sub

End Class
