' Stand-in for the maker's VelmeRel.Utility quantities with a unit (not served by any registry): a
' Single value together with its unit, converted with val_as and written and read as "12.5 mm".
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace VelmeRel.Utility

    Public Class Single_w_unit
        Private Shared ReadOnly mPattern As New Regex("^\s*([-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?)\s*(.*?)\s*$")

        Public Property val As Single
        Public Property unit As units.unit

        Public Sub New()
            Me.New(0, units.length.none())
        End Sub

        Public Sub New(NewSingle As Single, NewUnit As units.unit)
            Me.val = NewSingle
            Me.unit = NewUnit
        End Sub

        Public Sub New(Other As Single_w_unit)
            Me.New(Other.val, Other.unit)
        End Sub

        ''' <summary>Reads text such as "100 mm", "2.5 Mils" or "250 °C" (invariant culture), of any quantity.</summary>
        Public Sub New(Text As String)
            Me.New(Text, AddressOf units.find_any)
        End Sub

        ''' <summary>Reads text such as "100mm" or "2.5 Mils" (invariant culture) with the given unit lookup.</summary>
        Protected Sub New(Text As String, FindUnit As Func(Of String, units.unit))
            Dim m As Match = mPattern.Match(If(Text, ""))
            If Not m.Success Then Throw New FormatException("Not a value with a unit: '" & Text & "'.")
            val = Single.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture)
            unit = FindUnit(If(m.Groups(4).Value = "", "none", m.Groups(4).Value))
        End Sub

        Public Function val_as(Target As units.unit) As Single
            Return CSng(unit.convert(val, Target))
        End Function

        ''' <summary>The value of Other in this value's unit, for comparisons; a value without a unit is taken as it is.</summary>
        Private Shared Function Compare(a As Single_w_unit, b As Single_w_unit) As Integer
            Dim bv As Single = b.val
            If a.unit IsNot Nothing AndAlso b.unit IsNot Nothing AndAlso Not a.unit.is_none AndAlso Not b.unit.is_none Then bv = b.val_as(a.unit)
            Return a.val.CompareTo(bv)
        End Function

        Public Shared Operator <(a As Single_w_unit, b As Single_w_unit) As Boolean
            Return Compare(a, b) < 0
        End Operator

        Public Shared Operator >(a As Single_w_unit, b As Single_w_unit) As Boolean
            Return Compare(a, b) > 0
        End Operator

        Public Shared Operator <=(a As Single_w_unit, b As Single_w_unit) As Boolean
            Return Compare(a, b) <= 0
        End Operator

        Public Shared Operator >=(a As Single_w_unit, b As Single_w_unit) As Boolean
            Return Compare(a, b) >= 0
        End Operator

        Public Shared Operator =(a As Single_w_unit, b As Single_w_unit) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(a As Single_w_unit, b As Single_w_unit) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As Single_w_unit = TryCast(obj, Single_w_unit)
            If other Is Nothing OrElse other.GetType() IsNot Me.GetType() OrElse unit Is Nothing OrElse other.unit Is Nothing Then Return False
            If unit.Equals(other.unit) Then Return val = other.val
            Return Not unit.is_none AndAlso Not other.unit.is_none AndAlso val = other.val_as(unit)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return val.GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return ToString("G")
        End Function

        Public Overloads Function ToString(Format As String) As String
            Dim text As String = val.ToString(Format, CultureInfo.InvariantCulture)
            If unit Is Nothing OrElse unit.is_none Then Return text
            Return text & " " & unit.abbr
        End Function
    End Class

    Public Class Single_w_length
        Inherits Single_w_unit

        Public Sub New()
            MyBase.New(0, units.length.none())
        End Sub

        Public Sub New(NewSingle As Single, NewUnit As units.length)
            MyBase.New(NewSingle, NewUnit)
        End Sub

        Public Sub New(Other As Single_w_length)
            MyBase.New(Other)
        End Sub

        Public Sub New(Text As String)
            MyBase.New(Text, AddressOf units.length.create)
        End Sub

        ''' <summary>A length from a value of unknown type (a setting's val): a quantity with a length unit, or its text.</summary>
        Public Sub New(Value As Object)
            Me.New(If(TypeOf Value Is Single_w_unit, DirectCast(Value, Single_w_unit).ToString("R"), TryCast(Value, String)))
        End Sub

        Public Shadows Property unit As units.length
            Get
                Return DirectCast(MyBase.unit, units.length)
            End Get
            Set(value As units.length)
                MyBase.unit = value
            End Set
        End Property
    End Class

    Public Class Single_w_time
        Inherits Single_w_unit

        Public Sub New()
            MyBase.New(0, units.time.none())
        End Sub

        Public Sub New(NewSingle As Single, NewUnit As units.time)
            MyBase.New(NewSingle, NewUnit)
        End Sub

        Public Sub New(Other As Single_w_time)
            MyBase.New(Other)
        End Sub

        Public Sub New(Text As String)
            MyBase.New(Text, AddressOf units.time.create)
        End Sub

        Public Shadows Property unit As units.time
            Get
                Return DirectCast(MyBase.unit, units.time)
            End Get
            Set(value As units.time)
                MyBase.unit = value
            End Set
        End Property
    End Class

    Public Class Single_w_temperature
        Inherits Single_w_unit

        Public Sub New()
            MyBase.New(0, units.temperature.none())
        End Sub

        Public Sub New(NewSingle As Single, NewUnit As units.temperature)
            MyBase.New(NewSingle, NewUnit)
        End Sub

        Public Sub New(Other As Single_w_temperature)
            MyBase.New(Other)
        End Sub

        Public Sub New(Text As String)
            MyBase.New(Text, AddressOf units.temperature.create)
        End Sub

        Public Shadows Property unit As units.temperature
            Get
                Return DirectCast(MyBase.unit, units.temperature)
            End Get
            Set(value As units.temperature)
                MyBase.unit = value
            End Set
        End Property
    End Class

    Public Class Single_w_angle
        Inherits Single_w_unit

        Public Sub New()
            MyBase.New(0, units.angle.none())
        End Sub

        Public Sub New(NewSingle As Single, NewUnit As units.angle)
            MyBase.New(NewSingle, NewUnit)
        End Sub

        Public Sub New(Other As Single_w_angle)
            MyBase.New(Other)
        End Sub

        Public Sub New(Text As String)
            MyBase.New(Text, AddressOf units.angle.create)
        End Sub

        Public Shadows Property unit As units.angle
            Get
                Return DirectCast(MyBase.unit, units.angle)
            End Get
            Set(value As units.angle)
                MyBase.unit = value
            End Set
        End Property
    End Class

    ''' <summary>A plain number (a ratio, a count), kept with the quantities for a uniform interface.</summary>
    Public Class Single_w_nondim
        Inherits Single_w_unit

        Public Sub New()
            MyBase.New(0, units.length.none())
        End Sub

        Public Sub New(NewSingle As Single)
            MyBase.New(NewSingle, units.length.none())
        End Sub

        Public Sub New(Other As Single_w_nondim)
            MyBase.New(Other)
        End Sub
    End Class

    ''' <summary>A width and height with one length unit, written "w x h unit".</summary>
    Public Class SizeF_w_length
        Public Property val As SizeF
        Public Property unit As units.length

        Public Sub New()
            Me.New(SizeF.Empty, units.length.none())
        End Sub

        Public Sub New(NewSize As SizeF, NewUnit As units.length)
            val = NewSize
            unit = NewUnit
        End Sub

        Public Sub New(Width As Single, Height As Single, NewUnit As units.length)
            Me.New(New SizeF(Width, Height), NewUnit)
        End Sub

        Public Sub New(Other As SizeF_w_length)
            Me.New(Other.val, Other.unit)
        End Sub

        ''' <summary>Reads the text ToString writes, e.g. "0.0034 x 0.0034 mm".</summary>
        Public Sub New(Text As String)
            Dim parts As String() = If(Text, "").Split({"x"c, "X"c}, 2)
            If parts.Length <> 2 Then Throw New FormatException("Not a size with a unit: '" & Text & "'.")
            Dim h As New Single_w_length(parts(1))
            val = New SizeF(Single.Parse(parts(0).Trim(), CultureInfo.InvariantCulture), h.val)
            unit = h.unit
        End Sub

        Public Function val_as(Target As units.length) As SizeF
            Return New SizeF(CSng(unit.convert(val.Width, Target)), CSng(unit.convert(val.Height, Target)))
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As SizeF_w_length = TryCast(obj, SizeF_w_length)
            Return other IsNot Nothing AndAlso other.unit = unit AndAlso other.val = val
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return val.GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Dim text As String = val.Width.ToString("R", CultureInfo.InvariantCulture) & " x " & val.Height.ToString("R", CultureInfo.InvariantCulture)
            If unit Is Nothing OrElse unit.is_none Then Return text
            Return text & " " & unit.abbr
        End Function
    End Class

    ''' <summary>A rectangle with one length unit, written "x, y, w, h unit".</summary>
    Public Class RectF_w_length
        Public Property val As RectangleF
        Public Property unit As units.length

        Public Sub New()
            Me.New(RectangleF.Empty, units.length.none())
        End Sub

        Public Sub New(NewRect As RectangleF, NewUnit As units.length)
            val = NewRect
            unit = NewUnit
        End Sub

        Public Sub New(Other As RectF_w_length)
            Me.New(Other.val, Other.unit)
        End Sub

        Public Sub New(Text As String)
            Dim parts As String() = If(Text, "").Split(","c)
            If parts.Length <> 4 Then Throw New FormatException("Not a rectangle with a unit: '" & Text & "'.")
            Dim h As New Single_w_length(parts(3))
            Dim n As Func(Of Integer, Single) = Function(i) Single.Parse(parts(i).Trim(), CultureInfo.InvariantCulture)
            val = New RectangleF(n(0), n(1), n(2), h.val)
            unit = h.unit
        End Sub

        Public Function val_as(Target As units.length) As RectangleF
            Dim c As Func(Of Single, Single) = Function(v) CSng(unit.convert(v, Target))
            Return New RectangleF(c(val.X), c(val.Y), c(val.Width), c(val.Height))
        End Function

        Public Overrides Function ToString() As String
            Dim ci As CultureInfo = CultureInfo.InvariantCulture
            Dim text As String = String.Join(", ", {val.X.ToString("R", ci), val.Y.ToString("R", ci), val.Width.ToString("R", ci), val.Height.ToString("R", ci)})
            If unit Is Nothing OrElse unit.is_none Then Return text
            Return text & " " & unit.abbr
        End Function
    End Class

    ''' <summary>A range of one quantity, written "min, max" (each with its unit).</summary>
    Public Class MinMax_t
        Public Property Min As Single_w_unit
        Public Property Max As Single_w_unit

        Public Sub New(Minimum As Single, Maximum As Single, Unit As units.unit)
            Min = New Single_w_unit(Minimum, Unit)
            Max = New Single_w_unit(Maximum, Unit)
        End Sub

        ''' <summary>Reads the text ToString writes, e.g. "10, 200" or "12 mm, 500 mm".</summary>
        Public Sub New(Text As String)
            Dim parts As String() = If(Text, "").Split({","c, ";"c})
            If parts.Length <> 2 Then Throw New FormatException("Not a range: '" & Text & "'.")
            Min = New Single_w_unit(parts(0))
            Max = New Single_w_unit(parts(1))
        End Sub

        Public Overrides Function ToString() As String
            Return Min.ToString() & ", " & Max.ToString()
        End Function
    End Class

End Namespace
