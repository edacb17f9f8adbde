' Holds four identifiers (product, lot, operator and test), each paired with a flag that marks it
' as required. Each ID setter turns blank input into an empty string. Other input is checked with
' the imported IsValidFilename extension: a reserved-filename exception is tolerated, and any
' other exception is rethrown as InvalidMetadataException with the field name prefixed. The value
' is then stored trimmed. IsValidId applies the same check but returns a Boolean, and the copy
' constructor passes each ID back through these setters.
Imports VelmeRel.Utility

Public Class Metadata
    Private mProductId As String
    Private mProductIdRequired As Boolean
    Private mLotId As String
    Private mLotIdRequired As Boolean
    Private mOperatorId As String
    Private mOperatorIdRequired As Boolean
    Private mTestId As String
    Private mTestIdRequired As Boolean

    ''' <summary>
    ''' Non-throwing form of the setter check. Blank input counts as valid because the setters store
    ''' it as empty, and a reserved-name exception also passes. Any other exception returns False,
    ''' so "   " gives True.
    ''' </summary>
    Public Shared Function IsValidId(ByVal value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return True

        Try
            value.IsValidFilename()
        Catch ex As StringExtensions.ReservedFilenameException
            'Reserved names are accepted
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Starts every ID as empty so the getters never return Nothing. The required flags keep their
    ''' default of False.
    ''' </summary>
    Public Sub New()
        mLotId = String.Empty
        mOperatorId = String.Empty
        mProductId = String.Empty
        mTestId = String.Empty
    End Sub

    ''' <summary>
    ''' The IDs are copied through the public setters, so they are checked and trimmed again. The
    ''' required flags are copied straight into the fields.
    ''' </summary>
    Public Sub New(ByVal rhs As Metadata)
        ProductId = rhs.ProductId
        mProductIdRequired = rhs.ProductIdRequired
        LotId = rhs.LotId
        mLotIdRequired = rhs.LotIdRequired
        OperatorId = rhs.OperatorId
        mOperatorIdRequired = rhs.OperatorIdRequired
        TestId = rhs.TestId
        mTestIdRequired = rhs.TestIdRequired
    End Sub

    Public Property ProductId As String
        Get
            Return mProductId
        End Get
        Set(value As String)
            ' Nothing, an empty string or whitespace alone clears the ID without any validation.
            If String.IsNullOrWhiteSpace(value) Then
                mProductId = String.Empty
                Return
            End If

            Try
                ' Validation runs on the untrimmed value, and only an exception can reject it
                ' because any return value is discarded.
                value.IsValidFilename()
            Catch ex As StringExtensions.ReservedFilenameException
                'Reserved names are accepted
            Catch e As Exception
                ' The field name goes in front of the underlying message, so callers can tell
                ' which ID failed.
                Throw New Metadata.InvalidMetadataException("Product Id " & e.Message)
            End Try

            ' Stored trimmed, so "  A1 " becomes "A1".
            mProductId = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' The flag is only stored here; nothing in this class checks it when an ID is empty.
    ''' </summary>
    Public Property ProductIdRequired As Boolean
        Get
            Return mProductIdRequired
        End Get
        Set(value As Boolean)
            mProductIdRequired = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same blank, validation and trim rules as ProductId, and errors are prefixed with
    ''' "Lot Id".
    ''' </summary>
    Public Property LotId As String
        Get
            Return mLotId
        End Get
        Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
                mLotId = String.Empty
                Return
            End If

            Try
                value.IsValidFilename()
            Catch ex As StringExtensions.ReservedFilenameException
                'Reserved names are accepted
            Catch e As Exception
                Throw New Metadata.InvalidMetadataException("Lot Id " & e.Message)
            End Try

            mLotId = value.Trim()
        End Set
    End Property

    Public Property LotIdRequired As Boolean
        Get
            Return mLotIdRequired
        End Get
        Set(value As Boolean)
            mLotIdRequired = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same rules as ProductId, and errors are prefixed with "Operator Id".
    ''' </summary>
    Public Property OperatorId As String
        Get
            Return mOperatorId
        End Get
        Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
                mOperatorId = String.Empty
                Return
            End If

            Try
                value.IsValidFilename()
            Catch ex As StringExtensions.ReservedFilenameException
                'Reserved names are accepted
            Catch e As Exception
                Throw New Metadata.InvalidMetadataException("Operator Id " & e.Message)
            End Try

            mOperatorId = value.Trim()
        End Set
    End Property

    Public Property OperatorIdRequired As Boolean
        Get
            Return mOperatorIdRequired
        End Get
        Set(value As Boolean)
            mOperatorIdRequired = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same rules as ProductId, and errors are prefixed with "Test Id".
    ''' </summary>
    Public Property TestId As String
        Get
            Return mTestId
        End Get
        Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
                mTestId = String.Empty
                Return
            End If
            Try
                value.IsValidFilename()
            Catch ex As StringExtensions.ReservedFilenameException
                'Reserved names are accepted
            Catch e As Exception
                Throw New Metadata.InvalidMetadataException("Test Id " & e.Message)
            End Try

            mTestId = value.Trim()
        End Set
    End Property

    Public Property TestIdRequired As Boolean
        Get
            Return mTestIdRequired
        End Get
        Set(value As Boolean)
            mTestIdRequired = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps its own copy of the text and overrides Message to return it, rather than passing the
    ''' text to the base constructor.
    ''' </summary>
    Public Class MissingRequiredMetadataException
        Inherits Exception

        Private mMessage As String

        Public Sub New(ByVal Message As String)
            mMessage = Message
        End Sub

        Public Overrides ReadOnly Property Message As String
            Get
                Return mMessage
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Raised by the ID setters, and the message is handed to the base Exception.
    ''' </summary>
    Public Class InvalidMetadataException
        Inherits Exception

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class
End Class
