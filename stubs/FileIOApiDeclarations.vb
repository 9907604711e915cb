' Stand-in for the Windows file API declarations (kernel32.dll) that clHw200Coin.vb uses to open
' and close HID devices. It is not the Windows API: the only path it opens is the HW200 coin
' acceptor stand-in's (see Hid.vb).
Option Strict On

Namespace libBookingKiosk

    Public NotInheritable Class FileIOApiDeclarations

        Public Structure SECURITY_ATTRIBUTES
            Public nLength As Integer
            Public lpSecurityDescriptor As Integer
            Public bInheritHandle As Integer
        End Structure

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A new handle (a positive number) on the HW200's path while it is present, otherwise -1.
        ''' Access, sharing and flags are not checked.
        ''' </summary>
        Public Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
            Return Hw200Device.Open(lpFileName)
        End Function

        ''' <summary>
        ''' False when the handle is not open.
        ''' </summary>
        Public Shared Function CloseHandle(ByVal hObject As Integer) As Boolean
            Return Hw200Device.Close(hObject)
        End Function

    End Class

End Namespace
