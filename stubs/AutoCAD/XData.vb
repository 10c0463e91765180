' Stand-in for the CAD program's API (stubs/README.md): TypedValue, ResultBuffer and DxfCode (xdata, xrecords, filters).

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum DxfCode
        Invalid = -9999
        Start = 0
        Text = 1
        BlockName = 2
        AttributeTag = 2
        ShapeName = 3
        Handle = 5
        LinetypeName = 6
        TextStyleName = 7
        LayerName = 8
        XCoordinate = 10
        YCoordinate = 20
        ZCoordinate = 30
        Real = 40
        TxtSize = 40
        Angle = 50
        Color = 62
        Int16 = 70
        Int32 = 90
        LayoutName = 410
        ExtendedDataAsciiString = 1000
        ExtendedDataRegAppName = 1001
        ExtendedDataControlString = 1002
        ExtendedDataLayerName = 1003
        ExtendedDataBinaryChunk = 1004
        ExtendedDataHandle = 1005
        ExtendedDataXCoordinate = 1010
        ExtendedDataWorldXCoordinate = 1011
        ExtendedDataReal = 1040
        ExtendedDataDist = 1041
        ExtendedDataScale = 1042
        ExtendedDataInteger16 = 1070
        ExtendedDataInteger32 = 1071
        [Operator] = -4
    End Enum

    Partial Public Structure TypedValue
        Private ReadOnly _code As Short
        Private ReadOnly _value As Object
        Public Sub New(typeCode As Integer, value As Object)
            _code = CShort(typeCode)
            _value = value
        End Sub
        Public Sub New(typeCode As Integer)
            Me.New(typeCode, Nothing)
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
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
