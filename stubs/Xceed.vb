' Stand-in for the commercial Xceed zip library that BookingLog.vb imports as Xceed.Zip and
' Xceed.FileSystem. It is not the real library and does no archive work. It cannot tell a real
' licence key, so it refuses every key, and while unlicensed (always) every archive call throws
' the library's licence exception, as the real one does without a valid key.
Option Strict On

Imports System.ComponentModel

Namespace Xceed.Zip

    Public NotInheritable Class Licenser

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every key is refused: the stand-in has no way to check one.
        ''' </summary>
        Public Shared WriteOnly Property LicenseKey() As String
            Set(ByVal value As String)
                Throw New LicenseException(GetType(Licenser), Nothing, "The license key is not valid for this zip component.")
            End Set
        End Property

        ''' <summary>
        ''' The exception every archive call throws, as the component is never licensed.
        ''' </summary>
        Friend Shared Function NotLicensed(ByVal type As Type) As LicenseException
            Return New LicenseException(type, Nothing, "The zip component is not licensed: no valid license key was set.")
        End Function
    End Class

    Public Class ZipArchive
        Private _File As Xceed.FileSystem.DiskFile

        Public Sub New(ByVal zipFile As Xceed.FileSystem.DiskFile)
            _File = zipFile
        End Sub

        Public ReadOnly Property Exists() As Boolean
            Get
                Throw Licenser.NotLicensed(GetType(ZipArchive))
            End Get
        End Property

        Public Sub Create()
            Throw Licenser.NotLicensed(GetType(ZipArchive))
        End Sub

        Public Sub BeginUpdate()
            Throw Licenser.NotLicensed(GetType(ZipArchive))
        End Sub

        Public Sub EndUpdate()
            Throw Licenser.NotLicensed(GetType(ZipArchive))
        End Sub
    End Class

End Namespace

Namespace Xceed.FileSystem

    Public Class DiskFile
        Private _Path As String

        Public Sub New(ByVal path As String)
            _Path = path
        End Sub

        Public Sub MoveTo(ByVal destination As Xceed.Zip.ZipArchive, ByVal replaceExisting As Boolean)
            Throw Xceed.Zip.Licenser.NotLicensed(GetType(DiskFile))
        End Sub
    End Class

End Namespace
