' Stand-in support, not the project's own code: the input side of the stand-in devices of
' shared/DEVICES.md. The folder named by KIOSK_DEVICES holds one text file per device; the device
' is present while its file exists, and each line appended to it is one item put into the device.
Imports System.IO
Imports System.Text

Namespace KioskDevices

    Public Class DeviceFile
        Private _Path As String
        Private _Offset As Long = 0

        Public Sub New(ByVal name As String)
            Dim folder As String = Environment.GetEnvironmentVariable("KIOSK_DEVICES")
            If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Path.GetTempPath(), "kiosk-devices")
            _Path = Path.Combine(folder, name)
            ' Lines already there were put in before this stand-in ran (an earlier run's): not items.
            If Present Then _Offset = New FileInfo(_Path).Length
        End Sub

        Public ReadOnly Property Present() As Boolean
            Get
                Return File.Exists(_Path)
            End Get
        End Property

        ''' <summary>
        ''' The whole lines appended since the last call, each given once. A device that is absent
        ''' gives none, and its file is read from the start when it comes back.
        ''' </summary>
        Public Function NewItems() As List(Of String)
            Dim items As New List(Of String)
            Try
                If Not Present Then
                    _Offset = 0
                    Return items
                End If
                Using fs As New FileStream(_Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    If fs.Length < _Offset Then _Offset = 0
                    fs.Seek(_Offset, SeekOrigin.Begin)
                    Dim buffer(CInt(fs.Length - _Offset) - 1) As Byte
                    Dim count As Integer = fs.Read(buffer, 0, buffer.Length)
                    Dim lastNewLine As Integer = -1
                    If count > 0 Then lastNewLine = Array.LastIndexOf(buffer, CByte(10), count - 1)
                    If lastNewLine >= 0 Then
                        _Offset += lastNewLine + 1
                        For Each line As String In Encoding.ASCII.GetString(buffer, 0, lastNewLine).Split(ControlChars.Lf)
                            If line.Trim <> "" Then items.Add(line.Trim)
                        Next
                    End If
                End Using
            Catch ex As IOException
            End Try
            Return items
        End Function
    End Class

End Namespace
