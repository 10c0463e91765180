' Stand-in for the CAD program's API (stubs/README.md): Autodesk.AutoCAD.Colors (Color by index or RGB, ColorMethod, Transparency).
Namespace Autodesk.AutoCAD.Colors

    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByColor = 194
        ByAci = 195
        ByPen = 196
        Foreground = 197
        ''' <summary>
        ''' The real ColorMethod enum also has LayerOff (198) and LayerFrozen (199); this stub
        ''' defines neither, so those two methods cannot be named or passed in here.
        ''' </summary>
        None = 200
    End Enum

    Partial Public NotInheritable Class Color
        Private ReadOnly _method As ColorMethod
        Private ReadOnly _index As Short
        Private ReadOnly _r As Byte, _g As Byte, _b As Byte

        Private Sub New(method As ColorMethod, index As Short, r As Byte, g As Byte, b As Byte)
            _method = method : _index = index : _r = r : _g = g : _b = b
        End Sub

        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            Select Case method
                Case ColorMethod.ByLayer : Return New Color(ColorMethod.ByLayer, 256, 0, 0, 0)
                Case ColorMethod.ByBlock : Return New Color(ColorMethod.ByBlock, 0, 0, 0, 0)
                Case ColorMethod.ByAci, ColorMethod.ByPen, ColorMethod.Foreground
                    If index = 256 Then Return New Color(ColorMethod.ByLayer, 256, 0, 0, 0)
                    If index = 0 Then Return New Color(ColorMethod.ByBlock, 0, 0, 0, 0)
                    If index < 0 OrElse index > 256 Then Throw New ArgumentOutOfRangeException(NameOf(index))
                    Dim c = AciToRgb(index)
                    Return New Color(method, index, c.R, c.G, c.B)
                Case ColorMethod.None : Return New Color(ColorMethod.None, 257, 0, 0, 0)
                Case Else : Throw New ArgumentException("invalid color method for an index")
            End Select
        End Function

        Public Shared Function FromRgb(red As Byte, green As Byte, blue As Byte) As Color
            Return New Color(ColorMethod.ByColor, NearestAci(red, green, blue), red, green, blue)
        End Function

        ' For a true colour the nearest index colour, as the CAD program reports it.
        Public ReadOnly Property ColorIndex As Short
            Get
                Return _index
            End Get
        End Property

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim o = TryCast(obj, Color)
            Return o IsNot Nothing AndAlso o._method = _method AndAlso o._index = _index AndAlso o._r = _r AndAlso o._g = _g AndAlso o._b = _b
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return (CInt(_method) << 24) Xor (CInt(_index) << 16) Xor (CInt(_r) << 8) Xor _g Xor (CInt(_b) << 4)
        End Function
        ' "BYLAYER", "BYBLOCK", "<index>" or "<r>,<g>,<b>" (also read back by Parse for drawing files)
        Public Overrides Function ToString() As String
            Select Case _method
                Case ColorMethod.ByLayer : Return "BYLAYER"
                Case ColorMethod.ByBlock : Return "BYBLOCK"
                Case ColorMethod.ByColor : Return _r & "," & _g & "," & _b
                Case ColorMethod.None : Return "NONE"
                Case Else : Return _index.ToString()
            End Select
        End Function
        Public Shared Function Parse(s As String) As Color
            s = If(s, "").Trim().ToUpperInvariant()
            If s = "" OrElse s = "BYLAYER" Then Return FromColorIndex(ColorMethod.ByLayer, 256)
            If s = "BYBLOCK" Then Return FromColorIndex(ColorMethod.ByBlock, 0)
            If s = "NONE" Then Return FromColorIndex(ColorMethod.None, 257)
            Dim p = s.Split(","c)
            If p.Length = 3 Then Return FromRgb(CByte(p(0)), CByte(p(1)), CByte(p(2)))
            Return FromColorIndex(ColorMethod.ByAci, Short.Parse(s))
        End Function

        ' The standard index colours 1..9 exactly; 10..249 from the hue wheel (24 hues x 5 shades x 2 saturations); 250..255 greys.
        Private Shared Function AciToRgb(i As Short) As System.Drawing.Color
            Select Case i
                Case 1 : Return System.Drawing.Color.FromArgb(255, 0, 0)
                Case 2 : Return System.Drawing.Color.FromArgb(255, 255, 0)
                Case 3 : Return System.Drawing.Color.FromArgb(0, 255, 0)
                Case 4 : Return System.Drawing.Color.FromArgb(0, 255, 255)
                Case 5 : Return System.Drawing.Color.FromArgb(0, 0, 255)
                Case 6 : Return System.Drawing.Color.FromArgb(255, 0, 255)
                Case 7, 256 : Return System.Drawing.Color.FromArgb(255, 255, 255)
                Case 8 : Return System.Drawing.Color.FromArgb(128, 128, 128)
                Case 9 : Return System.Drawing.Color.FromArgb(192, 192, 192)
                Case 0 : Return System.Drawing.Color.FromArgb(0, 0, 0)
            End Select
            If i >= 250 Then
                Dim g = CInt(51 + (i - 250) * 40.8)
                If i = 250 Then g = 51
                Return System.Drawing.Color.FromArgb(g, g, g)
            End If
            Dim hue = ((i - 10) \ 10) * 15.0
            Dim shade = ((i - 10) Mod 10) \ 2
            Dim pale = ((i - 10) Mod 2) = 1
            Dim v = {1.0, 0.65, 0.5, 0.3, 0.15}(shade)
            Dim s = If(pale, 0.5, 1.0)
            Dim h = hue / 60.0
            Dim c = v * s
            Dim x = c * (1 - Math.Abs(h Mod 2 - 1))
            Dim m = v - c
            Dim r1, g1, b1 As Double
            Select Case CInt(Math.Floor(h)) Mod 6
                Case 0 : r1 = c : g1 = x
                Case 1 : r1 = x : g1 = c
                Case 2 : g1 = c : b1 = x
                Case 3 : g1 = x : b1 = c
                Case 4 : r1 = x : b1 = c
                Case Else : r1 = c : b1 = x
            End Select
            Return System.Drawing.Color.FromArgb(CInt((r1 + m) * 255), CInt((g1 + m) * 255), CInt((b1 + m) * 255))
        End Function

        Private Shared Function NearestAci(r As Byte, g As Byte, b As Byte) As Short
            Dim best As Short = 7, bestD As Double = Double.MaxValue
            For i As Short = 1 To 255
                Dim c = AciToRgb(i)
                Dim d = (CDbl(c.R) - r) ^ 2 + (CDbl(c.G) - g) ^ 2 + (CDbl(c.B) - b) ^ 2
                If d < bestD Then bestD = d : best = i
            Next
            Return best
        End Function
    End Class

    Partial Public Structure Transparency
        Private ReadOnly _alpha As Byte
        Private ReadOnly _set As Boolean
        Public Sub New(alpha As Byte)
            _alpha = alpha : _set = True
        End Sub
        Public ReadOnly Property Alpha As Byte
            Get
                Return If(_set, _alpha, CByte(255))
            End Get
        End Property
        Public ReadOnly Property IsByAlpha As Boolean
            Get
                Return _set
            End Get
        End Property
    End Structure

End Namespace
