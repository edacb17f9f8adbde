' Part of the VelmeRel.Recipe stand-in: writes an object's settings (its public read/write properties
' of plain types: text, numbers, enums, values with units, lists of text or numbers, nested settings
' objects) as XML attributes and elements, and reads them back, so filters and output
' configurations round-trip through the recipe file.
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Reflection
Imports System.Xml
Imports VelmeRel.Utility

Namespace VelmeRel.Recipe

    Friend Module SettingsXml

        ''' <summary>An element named Name with a Type attribute (the class's full name) and Source's settings.</summary>
        Public Function Write(Doc As XmlDocument, Name As String, Source As Object) As XmlElement
            Dim e As XmlElement = Doc.CreateElement(Name)
            e.SetAttribute("Type", Source.GetType().FullName)
            WriteProperties(e, Source)
            Return e
        End Function

        ''' <summary>A new object of the element's Type (from the loaded assemblies) with the element's settings.</summary>
        Public Function Read(E As XmlElement) As Object
            Dim typeName As String = E.GetAttribute("Type")
            Dim t As Type = FindType(typeName)
            If t Is Nothing Then Throw New FormatException("Unknown type '" & typeName & "' in recipe.")
            Dim result As Object = Activator.CreateInstance(t)
            ReadProperties(E, result)
            Return result
        End Function

        Private Function FindType(Name As String) As Type
            For Each a As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                Dim t As Type = a.GetType(Name, False, True)
                If t IsNot Nothing Then Return t
            Next
            Return Nothing
        End Function

        Private Function Settable(Source As Object) As IEnumerable(Of PropertyInfo)
            Return Source.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(p) p.CanRead AndAlso p.GetIndexParameters().Length = 0)
        End Function

        Public Sub WriteProperties(E As XmlElement, Source As Object)
            For Each p As PropertyInfo In Settable(Source)
                Dim value As Object = p.GetValue(Source, Nothing)
                If value Is Nothing Then Continue For
                Dim text As String = Nothing
                If p.CanWrite AndAlso TryFormat(value, text) Then
                    E.SetAttribute(p.Name, text)
                ElseIf TypeOf value Is IList AndAlso IsPlainList(p.PropertyType) Then
                    Dim le As XmlElement = E.OwnerDocument.CreateElement(p.Name)
                    For Each item As Object In DirectCast(value, IList)
                        Dim ie As XmlElement = E.OwnerDocument.CreateElement("Item")
                        TryFormat(item, text)
                        ie.InnerText = text
                        le.AppendChild(ie)
                    Next
                    E.AppendChild(le)
                ElseIf IsSettingsObject(p.PropertyType) Then
                    Dim ne As XmlElement = E.OwnerDocument.CreateElement(p.Name)
                    WriteProperties(ne, value)
                    E.AppendChild(ne)
                End If
            Next
        End Sub

        Public Sub ReadProperties(E As XmlElement, Target As Object)
            For Each p As PropertyInfo In Settable(Target)
                If p.CanWrite AndAlso E.HasAttribute(p.Name) Then
                    p.SetValue(Target, Parse(E.GetAttribute(p.Name), p.PropertyType), Nothing)
                    Continue For
                End If
                Dim child As XmlElement = TryCast(E.SelectSingleNode(p.Name), XmlElement)
                If child Is Nothing Then Continue For
                If IsPlainList(p.PropertyType) Then
                    Dim list As IList = TryCast(p.GetValue(Target, Nothing), IList)
                    If list Is Nothing AndAlso p.CanWrite Then
                        list = DirectCast(Activator.CreateInstance(p.PropertyType), IList)
                        p.SetValue(Target, list, Nothing)
                    End If
                    If list Is Nothing Then Continue For
                    list.Clear()
                    Dim itemType As Type = p.PropertyType.GetGenericArguments()(0)
                    For Each ie As XmlElement In child.SelectNodes("Item")
                        list.Add(Parse(ie.InnerText, itemType))
                    Next
                ElseIf IsSettingsObject(p.PropertyType) Then
                    Dim value As Object = p.GetValue(Target, Nothing)
                    If value Is Nothing AndAlso p.CanWrite Then
                        value = Activator.CreateInstance(p.PropertyType)
                        p.SetValue(Target, value, Nothing)
                    End If
                    If value IsNot Nothing Then ReadProperties(child, value)
                End If
            Next
        End Sub

        Private Function IsPlainList(T As Type) As Boolean
            If Not T.IsGenericType OrElse T.GetGenericTypeDefinition() IsNot GetType(List(Of )) Then Return False
            Dim item As Type = T.GetGenericArguments()(0)
            Return item Is GetType(String) OrElse item.IsPrimitive OrElse item.IsEnum
        End Function

        Private Function IsSettingsObject(T As Type) As Boolean
            Return T.IsClass AndAlso T IsNot GetType(String) AndAlso Not GetType(IEnumerable).IsAssignableFrom(T) AndAlso
                   T.GetConstructor(Type.EmptyTypes) IsNot Nothing AndAlso Not GetType(Image).IsAssignableFrom(T)
        End Function

        ''' <summary>The text of a plain value, or False for values of other kinds.</summary>
        Public Function TryFormat(Value As Object, ByRef Text As String) As Boolean
            Select Case True
                Case TypeOf Value Is String
                    Text = DirectCast(Value, String)
                Case TypeOf Value Is [Enum], TypeOf Value Is Boolean
                    Text = Value.ToString()
                Case TypeOf Value Is IConvertible AndAlso Value.GetType().IsPrimitive
                    Text = Convert.ToString(Value, CultureInfo.InvariantCulture)
                Case TypeOf Value Is Single_w_unit
                    Text = DirectCast(Value, Single_w_unit).ToString()
                Case TypeOf Value Is units.unit
                    Text = DirectCast(Value, units.unit).name
                Case TypeOf Value Is ImageFormat
                    Text = Value.ToString()
                Case TypeOf Value Is Size
                    Dim s As Size = DirectCast(Value, Size)
                    Text = s.Width.ToString(CultureInfo.InvariantCulture) & "," & s.Height.ToString(CultureInfo.InvariantCulture)
                Case Else
                    Return False
            End Select
            Return True
        End Function

        Public Function Parse(Text As String, T As Type) As Object
            Dim underlying As Type = If(Nullable.GetUnderlyingType(T), T)
            If underlying Is GetType(String) Then Return Text
            If underlying.IsEnum Then Return [Enum].Parse(underlying, Text, True)
            If underlying.IsPrimitive Then Return Convert.ChangeType(Text, underlying, CultureInfo.InvariantCulture)
            If underlying Is GetType(Size) Then
                Dim parts As String() = Text.Split(","c)
                Return New Size(Integer.Parse(parts(0), CultureInfo.InvariantCulture), Integer.Parse(parts(1), CultureInfo.InvariantCulture))
            End If
            If underlying Is GetType(ImageFormat) Then
                Dim f As PropertyInfo = GetType(ImageFormat).GetProperty(Text, BindingFlags.Public Or BindingFlags.Static Or BindingFlags.IgnoreCase)
                If f Is Nothing Then Throw New FormatException("Unknown image format '" & Text & "'.")
                Return f.GetValue(Nothing, Nothing)
            End If
            If GetType(units.unit).IsAssignableFrom(underlying) Then
                Dim create As MethodInfo = underlying.GetMethod("create", BindingFlags.Public Or BindingFlags.Static, Nothing, {GetType(String)}, Nothing)
                If create IsNot Nothing Then Return create.Invoke(Nothing, {Text})
            End If
            If underlying Is GetType(Single_w_unit) Then Return New Single_w_unit(Text)
            If GetType(Single_w_unit).IsAssignableFrom(underlying) Then
                Dim ctor As ConstructorInfo = underlying.GetConstructor({GetType(String)})
                If ctor IsNot Nothing Then Return ctor.Invoke({Text})
            End If
            Throw New FormatException("Cannot read a " & underlying.Name & " from '" & Text & "'.")
        End Function
    End Module

End Namespace
