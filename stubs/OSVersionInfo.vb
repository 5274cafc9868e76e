' Stand-in for the third-party OS-version helper JCS.OSVersionInfo: only the members that Installer1 calls.
Namespace JCS
    Public Class OSVersionInfo
        Public Enum SoftwareArchitecture
            Unknown
            Bit32
            Bit64
        End Enum

        Public Shared ReadOnly Property OSBits As SoftwareArchitecture
            Get
                If Environment.Is64BitOperatingSystem Then Return SoftwareArchitecture.Bit64
                Return SoftwareArchitecture.Bit32
            End Get
        End Property
    End Class
End Namespace
