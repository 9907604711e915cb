''' <summary>
''' A row of the stations table: a computer by its machine name.
''' </summary>
Public Class Station

    Public Sub New(ByVal StationID As Integer, ByVal Name As String)
        _StationID = StationID
        _Name = Name
    End Sub

    Private _StationID As Integer
    Public ReadOnly Property StationID() As Integer
        Get
            Return _StationID
        End Get
    End Property

    Private _Name As String
    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

End Class
