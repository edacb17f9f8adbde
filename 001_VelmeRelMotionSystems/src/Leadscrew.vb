Imports VelmeRel.Utility

''' <summary>
''' The leadscrew that turns a motor's rotation into travel: its extension type, its lead (travel per
''' turn) and its length (the travel it allows).
''' </summary>
Public Class Leadscrew

    Public Enum ExtensionValue
        P40X12
    End Enum

    Private mExtension As ExtensionValue
    Private mLead As Single_w_length
    Private mLength As Single_w_length

    Public Sub New(Extension As ExtensionValue, Lead As Single_w_length, Length As Single_w_length)
        mExtension = Extension
        mLead = Lead
        mLength = Length
    End Sub

    Public ReadOnly Property Extension As ExtensionValue
        Get
            Return mExtension
        End Get
    End Property

    Public ReadOnly Property Lead As Single_w_length
        Get
            Return mLead
        End Get
    End Property

    Public ReadOnly Property Length As Single_w_length
        Get
            Return mLength
        End Get
    End Property

End Class
