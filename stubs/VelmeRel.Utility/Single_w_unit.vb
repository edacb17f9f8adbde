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
        End Sub

        Public Sub New(Value As Single, Unit As units.unit)
            Me.val = Value
            Me.unit = Unit
        End Sub

        Public Sub New(Other As Single_w_unit)
            Me.New(Other.val, Other.unit)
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

        Public Sub New(Value As Single, Unit As units.length)
            MyBase.New(Value, Unit)
        End Sub

        Public Sub New(Other As Single_w_length)
            MyBase.New(Other)
        End Sub

        Public Sub New(Text As String)
            MyBase.New(Text, AddressOf units.length.create)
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

        Public Sub New(Value As Single, Unit As units.time)
            MyBase.New(Value, Unit)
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

End Namespace
