' Stand-in for the maker's VelmeRel.Utility units of measure (not served by any registry): each unit
' knows its quantity and how to convert to that quantity's base unit, and is found by name, plural
' name or abbreviation.

Namespace VelmeRel.Utility

    Partial Public Class units

        ''' <summary>
        ''' One unit of one quantity. A value in this unit is value * factor + offset in the base unit of
        ''' its quantity (metre, second ...). A unit without a factor is the quantity's "none".
        ''' </summary>
        Public Class unit
            Private ReadOnly mName As String
            Private ReadOnly mPluralName As String
            Private ReadOnly mAbbr As String
            Private ReadOnly mFactor As Double
            Private ReadOnly mOffset As Double

            Protected Sub New(Name As String, PluralName As String, Abbr As String, Factor As Double, Optional Offset As Double = 0)
                mName = Name
                mPluralName = PluralName
                mAbbr = Abbr
                mFactor = Factor
                mOffset = Offset
            End Sub

            ''' <summary>Copies a unit, so a quantity's public constructor can take one from its table.</summary>
            Protected Sub New(Other As unit)
                Me.New(Other.mName, Other.mPluralName, Other.mAbbr, Other.mFactor, Other.mOffset)
            End Sub

            Public ReadOnly Property name As String
                Get
                    Return mName
                End Get
            End Property

            Public ReadOnly Property plural_name As String
                Get
                    Return mPluralName
                End Get
            End Property

            Public ReadOnly Property abbr As String
                Get
                    Return mAbbr
                End Get
            End Property

            Public ReadOnly Property is_none As Boolean
                Get
                    Return Double.IsNaN(mFactor)
                End Get
            End Property

            ''' <summary>Converts Value from this unit to Target, which must be a unit of the same quantity.</summary>
            Public Function convert(Value As Double, Target As unit) As Double
                If Target Is Nothing OrElse Target.GetType() IsNot Me.GetType() Then Throw New ArgumentException("Cannot convert " & mPluralName & " to " & If(Target Is Nothing, "nothing", Target.plural_name) & ".")
                If is_none OrElse Target.is_none Then Throw New InvalidOperationException("A value without a unit cannot be converted.")
                If Target.mName = mName Then Return Value
                Return (Value * mFactor + mOffset - Target.mOffset) / Target.mFactor
            End Function

            ''' <summary>Finds Text among the names, plural names and abbreviations of Table, ignoring case.</summary>
            Protected Shared Function find(Of T As unit)(Table As T(), Text As String) As T
                Dim key As String = If(Text, "").Trim()
                Dim bare As String = key.TrimStart("°"c)
                For Each u As T In Table
                    If String.Equals(u.mName, key, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(u.mPluralName, key, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(u.mAbbr, key, StringComparison.OrdinalIgnoreCase) Then Return u
                    If bare <> "" AndAlso u.mAbbr.StartsWith("°") AndAlso String.Equals(u.mAbbr.TrimStart("°"c), bare, StringComparison.OrdinalIgnoreCase) Then Return u
                Next
                Throw New ArgumentException("Unknown unit: '" & Text & "'.")
            End Function

            Public Overrides Function Equals(obj As Object) As Boolean
                Dim other As unit = TryCast(obj, unit)
                Return other IsNot Nothing AndAlso other.GetType() Is Me.GetType() AndAlso other.mName = mName
            End Function

            Public Overrides Function GetHashCode() As Integer
                Return mName.GetHashCode()
            End Function

            Public Overrides Function ToString() As String
                Return mName
            End Function

            Public Shared Operator =(a As unit, b As unit) As Boolean
                If a Is Nothing OrElse b Is Nothing Then Return a Is b
                Return a.Equals(b)
            End Operator

            Public Shared Operator <>(a As unit, b As unit) As Boolean
                Return Not a = b
            End Operator
        End Class

        ''' <summary>Units of length; the base unit is the metre.</summary>
        Public Class length
            Inherits unit

            Private Shared ReadOnly mTable As length() = {
                New length("none", "None", "", Double.NaN),
                New length("nanometer", "Nanometers", "nm", 0.000000001),
                New length("micron", "Microns", "um", 0.000001),
                New length("mil", "Mils", "mil", 0.0000254),
                New length("millimeter", "Millimeters", "mm", 0.001),
                New length("inch", "Inches", "in", 0.0254),
                New length("meter", "Meters", "m", 1)}

            Private Sub New(Name As String, PluralName As String, Abbr As String, Factor As Double)
                MyBase.New(Name, PluralName, Abbr, Factor)
            End Sub

            ''' <summary>The length unit with this name, plural name or abbreviation ("Mils", "um" ...).</summary>
            Public Sub New(Name As String)
                MyBase.New(find(mTable, Name))
            End Sub

            Public Shared Function create(Name As String) As length
                Return find(mTable, Name)
            End Function

            Public Shared Function none() As length
                Return mTable(0)
            End Function

            Public Shared Function nanometer() As length
                Return mTable(1)
            End Function

            Public Shared Function micron() As length
                Return mTable(2)
            End Function

            Public Shared Function mil() As length
                Return mTable(3)
            End Function

            Public Shared Function millimeter() As length
                Return mTable(4)
            End Function

            Public Shared Function inch() As length
                Return mTable(5)
            End Function

            Public Shared Function meter() As length
                Return mTable(6)
            End Function
        End Class

        ''' <summary>Units of time; the base unit is the second.</summary>
        Public Class time
            Inherits unit

            Private Shared ReadOnly mTable As time() = {
                New time("none", "None", "", Double.NaN),
                New time("microsecond", "Microseconds", "us", 0.000001),
                New time("millisecond", "Milliseconds", "ms", 0.001),
                New time("second", "Seconds", "s", 1),
                New time("minute", "Minutes", "min", 60)}

            Private Sub New(Name As String, PluralName As String, Abbr As String, Factor As Double)
                MyBase.New(Name, PluralName, Abbr, Factor)
            End Sub

            Public Sub New(Name As String)
                MyBase.New(find(mTable, Name))
            End Sub

            Public Shared Function create(Name As String) As time
                Return find(mTable, Name)
            End Function

            Public Shared Function none() As time
                Return mTable(0)
            End Function

            Public Shared Function microsecond() As time
                Return mTable(1)
            End Function

            Public Shared Function millisecond() As time
                Return mTable(2)
            End Function

            Public Shared Function second() As time
                Return mTable(3)
            End Function

            Public Shared Function minute() As time
                Return mTable(4)
            End Function
        End Class

        ''' <summary>Units of temperature; the base unit is the kelvin.</summary>
        Public Class temperature
            Inherits unit

            Private Shared ReadOnly mTable As temperature() = {
                New temperature("none", "None", "", Double.NaN, 0),
                New temperature("celsius", "Celsius", "°C", 1, 273.15),
                New temperature("fahrenheit", "Fahrenheit", "°F", 5 / 9, 273.15 - 32 * 5 / 9),
                New temperature("kelvin", "Kelvin", "K", 1, 0)}

            Private Sub New(Name As String, PluralName As String, Abbr As String, Factor As Double, Offset As Double)
                MyBase.New(Name, PluralName, Abbr, Factor, Offset)
            End Sub

            Public Sub New(Name As String)
                MyBase.New(find(mTable, Name))
            End Sub

            Public Shared Function create(Name As String) As temperature
                Return find(mTable, Name)
            End Function

            Public Shared Function none() As temperature
                Return mTable(0)
            End Function

            Public Shared Function celsius() As temperature
                Return mTable(1)
            End Function

            Public Shared Function fahrenheit() As temperature
                Return mTable(2)
            End Function

            Public Shared Function kelvin() As temperature
                Return mTable(3)
            End Function
        End Class

        ''' <summary>Units of angle; the base unit is the radian.</summary>
        Public Class angle
            Inherits unit

            Private Shared ReadOnly mTable As angle() = {
                New angle("none", "None", "", Double.NaN),
                New angle("degree", "Degrees", "°", Math.PI / 180),
                New angle("radian", "Radians", "rad", 1)}

            Private Sub New(Name As String, PluralName As String, Abbr As String, Factor As Double)
                MyBase.New(Name, PluralName, Abbr, Factor)
            End Sub

            Public Sub New(Name As String)
                MyBase.New(find(mTable, Name))
            End Sub

            Public Shared Function create(Name As String) As angle
                Return find(mTable, Name)
            End Function

            Public Shared Function none() As angle
                Return mTable(0)
            End Function

            Public Shared Function degree() As angle
                Return mTable(1)
            End Function

            Public Shared Function radian() As angle
                Return mTable(2)
            End Function
        End Class

        ''' <summary>
        ''' The unit of any quantity that Text names (name, plural name or abbreviation); an empty
        ''' text or "none" gives the length none, the unit of a plain number.
        ''' </summary>
        Public Shared Function find_any(Text As String) As unit
            Dim key As String = If(Text, "").Trim()
            If key = "" OrElse String.Equals(key, "none", StringComparison.OrdinalIgnoreCase) Then Return length.none()
            For Each finder As Func(Of String, unit) In New Func(Of String, unit)() {AddressOf length.create, AddressOf time.create, AddressOf temperature.create, AddressOf angle.create}
                Try
                    Return finder(key)
                Catch ex As ArgumentException
                End Try
            Next
            Throw New ArgumentException("Unknown unit: '" & Text & "'.")
        End Function

    End Class

End Namespace
