' Stand-in for the maker's VelmeRel.Utility settings sets (not served by any registry): named, typed
' values with editor hints, read from and written to XML files.
'
' XML form (one file may hold several sets):
'   <?xml version="1.0" encoding="utf-8"?>
'   <property_sets>
'     <property_set name="UserConfiguration">
'       <Iris>50</Iris>
'       <InitialPosition>100 mm</InitialPosition>
'     </property_set>
'   </property_sets>
' Each item is an element named by the item's name holding its value as text (invariant culture;
' enum values by name, quantities as "12.5 mm"). A set may also be written as an element named by
' the set, e.g. <UserConfiguration>...</UserConfiguration>.
Imports System.Globalization
Imports System.Xml

Namespace VelmeRel.Utility

    ''' <summary>One named value. Its type is the type of the value it was made with.</summary>
    Public Class property_item
        Private mVal As Object

        Public Sub New(Name As String, DefaultValue As Object)
            Me.name = Name
            mVal = DefaultValue
        End Sub

        Public Sub New(Other As property_item)
            Me.New(Other.name, Other.mVal)
            gui_category = Other.gui_category
            gui_visible = Other.gui_visible
            gui_displayname = Other.gui_displayname
            gui_description = Other.gui_description
            min = Other.min
            max = Other.max
        End Sub

        Public Property name As String

        ''' <summary>The value as text (as written to XML: invariant culture, enum names, "12.5 mm").</summary>
        Public ReadOnly Property val As String
            Get
                Return ToText(mVal)
            End Get
        End Property

        ''' <summary>The value itself.</summary>
        Public ReadOnly Property val_obj As Object
            Get
                Return mVal
            End Get
        End Property

        ''' <summary>True once set gave a different value; the owner clears it when it has applied the value.</summary>
        Public Property changed As Boolean

        Public Property gui_category As String = ""
        Public Property gui_visible As Boolean = True
        Public Property gui_displayname As String
        Public Property gui_description As String = ""
        Public Property min As Object
        Public Property max As Object

        Public Sub set_range_limits(Minimum As Object, Maximum As Object)
            min = Minimum
            max = Maximum
        End Sub

        ''' <summary>
        ''' Stores Value converted to the type of the current value where it converts (text such as
        ''' "12.5 mm" for a length, an enum name, "True"); otherwise as given.
        ''' </summary>
        Public Sub [set](Value As Object)
            Dim v As Object = ConvertTo(Value, If(mVal Is Nothing, Nothing, mVal.GetType()))
            If Not Object.Equals(v, mVal) Then changed = True
            mVal = v
        End Sub

        Public Overrides Function ToString() As String
            Return val
        End Function

        Friend Shared Function ToText(Value As Object) As String
            If Value Is Nothing Then Return ""
            If TypeOf Value Is Single Then Return DirectCast(Value, Single).ToString("R", CultureInfo.InvariantCulture)
            If TypeOf Value Is Double Then Return DirectCast(Value, Double).ToString("R", CultureInfo.InvariantCulture)
            If TypeOf Value Is IFormattable AndAlso Not TypeOf Value Is [Enum] Then Return DirectCast(Value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Return Value.ToString()
        End Function

        Private Shared Function ConvertTo(Value As Object, Target As Type) As Object
            If Value Is Nothing OrElse Target Is Nothing OrElse Target.IsInstanceOfType(Value) Then Return Value
            Try
                If Target Is GetType(String) Then Return ToText(Value)
                Dim text As String = TryCast(Value, String)
                If Target.IsEnum Then
                    If text IsNot Nothing Then Return [Enum].Parse(Target, text.Trim(), True)
                    Return [Enum].ToObject(Target, Value)
                End If
                If Target Is GetType(Boolean) AndAlso text IsNot Nothing Then
                    Dim n As Double
                    If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, n) Then Return n <> 0
                    Return Boolean.Parse(text.Trim())
                End If
                If Target.IsPrimitive OrElse Target Is GetType(Decimal) Then Return Convert.ChangeType(Value, Target, CultureInfo.InvariantCulture)
                If text IsNot Nothing Then
                    Dim ctor = Target.GetConstructor({GetType(String)})
                    If ctor IsNot Nothing Then Return ctor.Invoke({text})
                End If
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is Reflection.TargetInvocationException
                Throw New FormatException("'" & ToText(Value) & "' is not a valid " & Target.Name & " value.", ex)
            End Try
            Return Value
        End Function
    End Class

    ''' <summary>A named set of property_items, looked up by name (case-insensitive).</summary>
    Public Class property_set
        Implements IEnumerable(Of property_item)

        Private ReadOnly mItems As New List(Of property_item)

        Public Sub New()
        End Sub

        Public Sub New(Name As String)
            Me.name = Name
        End Sub

        Public Property name As String = ""

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        ''' <summary>Adds Item; an item of the same name is replaced.</summary>
        Public Sub add(Item As property_item)
            Dim i As Integer = IndexOf(Item.name)
            If i >= 0 Then mItems(i) = Item Else mItems.Add(Item)
        End Sub

        Public Function exists(Name As String) As Boolean
            Return IndexOf(Name) >= 0
        End Function

        Default Public ReadOnly Property Item(Name As String) As property_item
            Get
                Dim i As Integer = IndexOf(Name)
                If i < 0 Then Throw New KeyNotFoundException("The property '" & Name & "' does not exist in '" & Me.name & "'.")
                Return mItems(i)
            End Get
        End Property

        Default Public ReadOnly Property Item(Name As [Enum]) As property_item
            Get
                Return Item(Name.ToString())
            End Get
        End Property

        Public Function prop(Name As String) As property_item
            Return Item(Name)
        End Function

        Public Function prop(Name As [Enum]) As property_item
            Return Item(Name.ToString())
        End Function

        ''' <summary>Sets each item of this set that Other also holds to Other's value.</summary>
        Public Sub import(Other As property_set)
            For Each o As property_item In Other
                If exists(o.name) Then Item(o.name).set(o.val_obj)
            Next
        End Sub

        ''' <summary>A deep copy: new items with the same values and hints.</summary>
        Public Function clone() As property_set
            Dim copy As New property_set(name)
            For Each i As property_item In mItems
                copy.add(New property_item(i))
            Next
            Return copy
        End Function

        Private Function IndexOf(Name As String) As Integer
            Return mItems.FindIndex(Function(i) String.Equals(i.name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of property_item) Implements IEnumerable(Of property_item).GetEnumerator
            Return mItems.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function

#Region "XML"

        ''' <summary>Writes this set alone to Filename.</summary>
        Public Sub to_xml_file(Filename As String)
            to_xml_file(New List(Of property_set) From {Me}, Filename)
        End Sub

        Public Shared Sub to_xml_file(PropertySet As property_set, Filename As String)
            to_xml_file(New List(Of property_set) From {PropertySet}, Filename)
        End Sub

        Public Shared Sub to_xml_file(PropertySets As List(Of property_set), Filename As String)
            Dim doc As New XmlDocument
            doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
            Dim root As XmlElement = doc.CreateElement("property_sets")
            doc.AppendChild(root)
            For Each s As property_set In PropertySets
                Dim e As XmlElement = doc.CreateElement("property_set")
                e.SetAttribute("name", s.name)
                For Each i As property_item In s
                    e.AppendChild(doc.CreateElement(XmlConvert.EncodeLocalName(i.name))).InnerText = i.val
                Next
                root.AppendChild(e)
            Next
            Dim folder As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(Filename))
            If Not IO.Directory.Exists(folder) Then IO.Directory.CreateDirectory(folder)
            doc.Save(Filename)
        End Sub

        ''' <summary>The sets that the file holds, each with its items as text values.</summary>
        Public Shared Function xml_file_contents(Filename As String) As List(Of property_set)
            Dim doc As New XmlDocument
            doc.Load(Filename)
            Dim result As New List(Of property_set)
            For Each e As XmlElement In SetElements(doc)
                Dim s As New property_set(SetName(e))
                For Each c As XmlElement In e.ChildNodes.OfType(Of XmlElement)()
                    s.add(New property_item(XmlConvert.DecodeName(c.LocalName), c.InnerText))
                Next
                result.Add(s)
            Next
            Return result
        End Function

        Public Shared Sub from_xml_file(Filename As String, PropertySet As property_set, EntryName As String)
            Dim doc As New XmlDocument
            doc.Load(Filename)
            from_xml(doc, PropertySet, EntryName)
        End Sub

        ''' <summary>
        ''' Sets the items of PropertySet from the set named SetName in Xml. Elements naming items that
        ''' the set does not hold are ignored; items that the XML lacks keep their values.
        ''' </summary>
        Public Shared Sub from_xml_str(PropertySet As property_set, Xml As String, SetName As String)
            Dim doc As New XmlDocument
            doc.LoadXml(Xml)
            from_xml(doc, PropertySet, SetName)
        End Sub

        Private Shared Sub from_xml(Doc As XmlDocument, PropertySet As property_set, Name As String)
            Dim e As XmlElement = SetElements(Doc).FirstOrDefault(Function(x) String.Equals(SetName(x), Name, StringComparison.OrdinalIgnoreCase))
            If e Is Nothing Then Throw New KeyNotFoundException("The XML holds no property set named '" & Name & "'.")
            For Each c As XmlElement In e.ChildNodes.OfType(Of XmlElement)()
                Dim n As String = XmlConvert.DecodeName(c.LocalName)
                If PropertySet.exists(n) Then PropertySet.Item(n).set(c.InnerText)
            Next
        End Sub

        ''' <summary>The set elements: the children of the root, or the root itself when it holds items.</summary>
        Private Shared Function SetElements(Doc As XmlDocument) As List(Of XmlElement)
            Dim root As XmlElement = Doc.DocumentElement
            If root.LocalName <> "property_sets" Then Return New List(Of XmlElement) From {root}
            Return root.ChildNodes.OfType(Of XmlElement)().ToList()
        End Function

        Private Shared Function SetName(e As XmlElement) As String
            If e.LocalName = "property_set" Then Return e.GetAttribute("name")
            Return XmlConvert.DecodeName(e.LocalName)
        End Function

#End Region

    End Class

End Namespace
