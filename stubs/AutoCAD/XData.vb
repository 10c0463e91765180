' Stand-in for the CAD program's API (stubs/README.md): TypedValue, ResultBuffer and DxfCode (xdata, xrecords, filters).

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum DxfCode
        Invalid = -9999
        Start = 0
        Text = 1
        BlockName = 2
        Handle = 5
        LayerName = 8
        Angle = 50
        Color = 62
        Int16 = 70
        Int32 = 90
        ExtendedDataAsciiString = 1000
        ExtendedDataRegAppName = 1001
        ExtendedDataHandle = 1005
        ExtendedDataInteger16 = 1070
        [Operator] = -4
    End Enum

    Partial Public Structure TypedValue
        Private ReadOnly _code As Short
        Private ReadOnly _value As Object
        Public Sub New(typeCode As Integer, value As Object)
            _code = CShort(typeCode)
            _value = value
        End Sub
        Public ReadOnly Property TypeCode As Short
            Get
                Return _code
            End Get
        End Property
        Public ReadOnly Property Value As Object
            Get
                Return _value
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return "(" & _code & "," & If(_value Is Nothing, "", _value.ToString()) & ")"
        End Function
    End Structure

    Partial Public Class ResultBuffer
        Implements IEnumerable, IDisposable
        Private ReadOnly _items As New List(Of TypedValue)
        Public Sub New()
        End Sub
        Public Sub New(ParamArray values As TypedValue())
            If values IsNot Nothing Then _items.AddRange(values)
        End Sub
        Public Sub Add(value As TypedValue)
            _items.Add(value)
        End Sub
        Public Function AsArray() As TypedValue()
            Return _items.ToArray()
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
        ''' <summary>
        ''' Empty in this stub because the items are a managed list, unlike the CAD program's
        ''' ResultBuffer, which frees its unmanaged resbuf chain on Dispose.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
