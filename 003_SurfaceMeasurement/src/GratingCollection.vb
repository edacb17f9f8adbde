' Holds the list of gratings, read from and written back to an XML file of named property sets,
' with sorting, case-insensitive serial-number lookup and filtering by how each grating is
' defined. Load appends one Grating per named entry and remembers the file. Save writes each
' grating's properties under its serial number and updates the remembered file, so the
' parameterless Save overwrites whichever file was last loaded or saved. One shared instance is
' handed out by Singleton. Lookups pass their key to a predicate through a private field, which
' each lookup sets just before searching.
Option Explicit On
Imports VelmeRel

Public Class GratingCollection
    Inherits List(Of Algorithms.Grating)

    Private Shared mSingleton As GratingCollection
    ''' <summary>
    ''' File used by the parameterless Save; both Load and Save(Filename) set it.
    ''' </summary>
    Private mPreviousFile As String

    Public Shared Function Singleton() As GratingCollection
        ' The shared instance is created on the first call, and every later call returns that same
        ' object.
        If mSingleton Is Nothing Then mSingleton = New GratingCollection
        Return mSingleton
    End Function

    Public Enum SortByValue
        Frequency
        Pitch
        SerialNumber
        FringeHeight
        FringeValue
    End Enum

    Private Class GratingComparer
        Implements IComparer(Of Algorithms.Grating)
        Private mSortBy As SortByValue

        Public Sub New(ByVal SortBy As SortByValue)
            mSortBy = SortBy
        End Sub

        Public Function Compare(ByVal x As Algorithms.Grating, ByVal y As Algorithms.Grating) As Integer Implements System.Collections.Generic.IComparer(Of Algorithms.Grating).Compare
            ' There is no Case Else, so a value outside the enum leaves the function returning 0
            ' and all items compare equal.
            Select Case mSortBy
                Case SortByValue.FringeHeight
                    ' In VB, CInt(True) is -1 and CInt(False) is 0, so this yields -1 when x is
                    ' smaller, 1 when larger and 0 when equal, giving ascending order; for heights
                    ' 2 and 5 it gives -1 - 0 = -1, so x sorts first.
                    Return CInt(x.FringeHeight < y.FringeHeight) - CInt(x.FringeHeight > y.FringeHeight)
                Case SortByValue.Frequency
                    Return CInt(x.LineFrequency.val < y.LineFrequency.val) - CInt(x.LineFrequency.val > y.LineFrequency.val)
                Case SortByValue.FringeValue
                    Return CInt(x.FringeValue < y.FringeValue) - CInt(x.FringeValue > y.FringeValue)
                Case SortByValue.Pitch
                    Return CInt(x.Pitch < y.Pitch) - CInt(x.Pitch > y.Pitch)
                Case SortByValue.SerialNumber
                    Return CInt(x.SerialNumber < y.SerialNumber) - CInt(x.SerialNumber > y.SerialNumber)
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Shadows List.Sort, so through a GratingCollection reference the only sort offered takes an
    ''' enum key; List's own overloads stay reachable through a base-type reference.
    ''' </summary>
    Public Shadows Sub Sort(ByVal Value As SortByValue)
        MyBase.Sort(New GratingComparer(Value))
    End Sub

    Public Sub Load(ByVal Filename As String)
        ' The name is stored before the existence check, so after a failed Load the parameterless
        ' Save still targets this file.
        mPreviousFile = Filename
        If Not System.IO.File.Exists(Filename) Then Throw New System.IO.FileNotFoundException(Filename)
        ' Existing items are kept and each named entry adds one Grating, so loading the same file
        ' twice duplicates them.
        For Each entry In Utility.property_set.xml_file_contents(Filename)
            Dim TempGratingPropertySet As Utility.property_set = Algorithms.Grating.property_template

            ' Fills the template's values from the file entry with this name.
            Utility.property_set.from_xml_file(Filename, TempGratingPropertySet, entry.name)
            Me.Add(New Algorithms.Grating(TempGratingPropertySet))
        Next
    End Sub

    Public Sub Save()
        If String.IsNullOrEmpty(mPreviousFile) Then Throw New Exception("There is no previously loaded or saved Gratings.xml file filename in memory.")
        Save(mPreviousFile)
    End Sub

    Public Sub Save(ByVal Filename As String)
        Dim TempGratingPropertySet As Utility.property_set
        Dim PropertySets As New List(Of Utility.property_set)
        For Each item As Algorithms.Grating In Me
            TempGratingPropertySet = item.properties
            ' Naming each set by serial number makes the serial number the entry name that Load
            ' reads back.
            TempGratingPropertySet.name = item.SerialNumber
            PropertySets.Add(TempGratingPropertySet)
        Next
        Utility.property_set.to_xml_file(PropertySets, Filename)
        ' The file is remembered only after the write returns, so a failed write leaves the
        ' earlier target in place.
        mPreviousFile = Filename
    End Sub

    Private SerialNumberToFind As String
    Default Public Shadows ReadOnly Property ItemWithSerialNumber(ByVal SerialNumber As String) As Algorithms.Grating
        Get
            ' The key reaches FindItemWithSerialNumber through this field; List.Find returns
            ' Nothing when no serial number matches.
            SerialNumberToFind = SerialNumber
            Return MyBase.Find(New Predicate(Of Algorithms.Grating)(AddressOf FindItemWithSerialNumber))
        End Get
    End Property

    ''' <summary>
    ''' The list's own item at Index, readable and writable through the default property.
    ''' </summary>
    Default Public Shadows Property ItemWithSerialNumber(ByVal Index As Integer) As Algorithms.Grating
        Get
            Return MyBase.Item(Index)
        End Get
        Set(ByVal Value As Algorithms.Grating)
            MyBase.Item(Index) = Value
        End Set
    End Property

    Public Shadows ReadOnly Property IndexWithSerialNumber(ByVal SerialNumber As String) As Integer
        Get
            SerialNumberToFind = SerialNumber
            ' FindIndex returns -1 when no grating matches.
            Return MyBase.FindIndex(New Predicate(Of Algorithms.Grating)(AddressOf FindItemWithSerialNumber))
        End Get
    End Property

    Private Function FindItemWithSerialNumber(ByVal item As Algorithms.Grating) As Boolean
        ' Both sides are lower-cased, so "AB12" and "ab12" match.
        If item.SerialNumber.ToLower = SerialNumberToFind.ToLower Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Frequency and Pitch filter on each grating's DefinedBy; a value not listed reaches End
    ''' Select and returns Nothing.
    ''' </summary>
    Public Function FindAllDefinedBy(ByVal Definition As Algorithms.Grating.GratingDefinition) As List(Of Algorithms.Grating)
        Select Case Definition
            Case Algorithms.Grating.GratingDefinition.Frequency
                Return MyBase.FindAll(New Predicate(Of Algorithms.Grating)(AddressOf FindItemDefinedByFrequency))
            Case Algorithms.Grating.GratingDefinition.Pitch
                Return MyBase.FindAll(New Predicate(Of Algorithms.Grating)(AddressOf FindItemDefinedByPitch))
            ' The result is a new list, so adding to or removing from it leaves the collection
            ' unchanged.
            Case Algorithms.Grating.GratingDefinition.FringeHeight, Algorithms.Grating.GratingDefinition.bySerialNum
                ' Every grating has a serial number and a fringe height, so these list them all.
                Return New List(Of Algorithms.Grating)(Me)
        End Select
    End Function

    ''' <summary>
    ''' Predicates for FindAllDefinedBy; each accepts only gratings whose DefinedBy equals one
    ''' definition.
    ''' </summary>
    Private Function FindItemDefinedByFrequency(ByVal item As Algorithms.Grating) As Boolean
        If item.DefinedBy = Algorithms.Grating.GratingDefinition.Frequency Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function FindItemDefinedByPitch(ByVal item As Algorithms.Grating) As Boolean
        If item.DefinedBy = Algorithms.Grating.GratingDefinition.Pitch Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
