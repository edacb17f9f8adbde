' Stand-in for the maker's licence checks (VelmeRel.License, not served by any registry). No licence,
' dongle or runtime can be had here, so every check refuses.
Namespace VelmeRel.License

    Public Enum LicenseName
        SRM
        CodeReader
        PartTracking
        InternalLicense
    End Enum

    Public NotInheritable Class LicenseCheck

        Private Sub New()
        End Sub

        ''' <summary>The maker's internal (engineering) licence: never present.</summary>
        Public Shared Function VelmeRel_Internal_License() As Boolean
            Return HasLicense(LicenseName.InternalLicense)
        End Function

        ''' <summary>Whether the licence Name is installed: a licence stand-in always refuses.</summary>
        Public Shared Function HasLicense(Name As LicenseName) As Boolean
            Return False
        End Function

    End Class

End Namespace
