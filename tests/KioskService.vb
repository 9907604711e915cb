Imports System.Net
Imports System.Security
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The service under test, in a process and a folder of its own, started as stubs/service.sh
''' starts it, on the test database, with the front end's stand-in (a process named Lockdown), the
''' stand-in devices' folder and, when asked, the serial device stand-ins. Dispose stops all of it.
''' </summary>
Public Class KioskService
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot()
    Public Shared ReadOnly ConnectString As String = If(Environment.GetEnvironmentVariable("KIOSK_TEST_DB"), "Host=localhost;Username=kiosk;Password=kiosk;Database=bookingkiosk_test")
    Public Shared ReadOnly Port As String = If(Environment.GetEnvironmentVariable("KIOSK_TEST_PORT"), "8091")
    Public Const Entity As Integer = 1001

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "kiosk-test-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Devices As String = Path.Combine(Folder, "devices")
    Private _Service As Process
    Private _FrontEnd As Process
    Private _SerialDevices As Process

    ''' <summary>
    ''' Resets the test database to one site, this machine's station (unless withStation is False),
    ''' one person (Entity) and the settings, with the given ones in place of the defaults.
    ''' </summary>
    Public Sub New(Optional ByVal settings As Dictionary(Of String, String) = Nothing, Optional ByVal withStation As Boolean = True)
        Directory.CreateDirectory(Devices)
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        For Each f As String In Directory.GetFiles(bin).Where(Function(n) n.EndsWith(".dll") OrElse n.EndsWith(".exe"))
            File.Copy(f, Path.Combine(Folder, Path.GetFileName(f)))
        Next
        Dim config As New XmlDocument
        config.Load(Path.Combine(Root, "serBookingKiosk", "bin", New DirectoryInfo(bin).Parent.Name, "net48", "serBookingKiosk.exe.config"))
        For Each add As XmlElement In config.SelectNodes("/configuration/connectionStrings/add")
            add.SetAttribute("connectionString", ConnectString)
        Next
        config.Save(Path.Combine(Folder, "serBookingKiosk.exe.config"))

        Dim options As New Dictionary(Of String, String) From {
            {"EnableBookingKiosk", "True"}, {"KioskBillAcceptorEnable", "False"}, {"ATMBillAcceptorEnable", "False"},
            {"KioskCoinEnable", "False"}, {"CoinEnable", "False"}, {"KioskCoinType", "2"}, {"KioskCoinPort", "1"},
            {"KioskPort", Port}, {"KioskCashDrawer", "7"}, {"Accept1", "True"}, {"Accept2", "True"}, {"Accept5", "True"},
            {"Accept10", "True"}, {"Accept20", "True"}, {"Accept50", "True"}, {"Accept100", "True"}}
        If settings IsNot Nothing Then
            For Each s In settings
                options(s.Key) = s.Value
            Next
        End If
        Execute("TRUNCATE sites, stations, entities, pending_cash_loads, registry")
        Execute("INSERT INTO sites VALUES (1, 'Main', 'BookingKiosk')")
        Execute("INSERT INTO entities VALUES (@p0, 'Alex Example')", Entity)
        Execute("INSERT INTO registry VALUES (0, 1, 0, 0, 'DefaultSiteID', '1')")
        For Each s In options
            Execute("INSERT INTO registry VALUES (1, 1, 1, 0, @p0, @p1)", s.Key, s.Value)
        Next
        If withStation Then AddStation()
    End Sub

    Private Shared Function FindRoot() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(dir.FullName, "BookingKiosk.sln"))
            dir = dir.Parent
        End While
        Return dir.FullName
    End Function

    Public Shared Sub AddStation()
        Execute("INSERT INTO stations VALUES (1, @p0)", Environment.MachineName)
    End Sub

    Public Shared Function Execute(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using connection As New NpgsqlConnection(ConnectString)
            connection.Open()
            Using command As New NpgsqlCommand(sql, connection)
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("p" & i, values(i))
                Next
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' How many pending cash loads hold the condition, for the test's entity.
    ''' </summary>
    Public Shared Function Loads(ByVal condition As String) As Integer
        Return CInt(Execute("SELECT count(*) FROM pending_cash_loads WHERE entity_id = @p0 AND " & condition, Entity))
    End Function

    ''' <summary>
    ''' Starts the front end's stand-in and the service, and waits until its SOAP endpoint answers
    ''' (unless told not to wait).
    ''' </summary>
    Public Sub Start(Optional ByVal waitForSoap As Boolean = True)
        File.Copy("/bin/sleep", Path.Combine(Folder, "Lockdown"))
        _FrontEnd = Process.Start(Path.Combine(Folder, "Lockdown"), "1000")
        Dim info As New ProcessStartInfo("bash", Path.Combine(Root, "stubs", "service.sh") & " " & Folder) With {.UseShellExecute = False}
        info.EnvironmentVariables("KIOSK_DEVICES") = Devices
        _Service = Process.Start(info)
        If waitForSoap Then Assert.True(WaitFor(Function() Soap("KioskServiceName") = "BookingKiosk", 60), "the service did not answer")
    End Sub

    ''' <summary>
    ''' Starts the serial device stand-ins (the bill acceptor and the ccTalk coin acceptor).
    ''' </summary>
    Public Sub StartSerialDevices()
        Dim info As New ProcessStartInfo("setsid", "bash " & Path.Combine(Root, "stubs", "serial-devices.sh") & " " & Path.Combine(Folder, "serial")) With {.UseShellExecute = False}
        info.EnvironmentVariables("KIOSK_DEVICES") = Devices
        _SerialDevices = Process.Start(info)
        Assert.True(WaitFor(Function() File.Exists("/dev/ttyUSB0") AndAlso File.Exists("/dev/ttyUSB1"), 30), "no serial stand-ins")
    End Sub

    ''' <summary>
    ''' Opens a session for Entity over SOAP; IsNewCredit tells of it once.
    ''' </summary>
    Public Sub OpenSession(ByVal maxDeposit As Integer)
        Soap("EnableKiosk", "EntityID", CStr(Entity), "EntityName", "Alex Example", "MaxDeposit", CStr(maxDeposit))
        Assert.Equal("true", Soap("IsNewCredit"))
    End Sub

    ''' <summary>
    ''' Whether the number of pending cash loads holding the condition reaches count in time.
    ''' </summary>
    Public Shared Function Booked(ByVal condition As String, ByVal count As Integer) As Boolean
        Return WaitFor(Function() Loads(condition) = count, 15)
    End Function

    ''' <summary>
    ''' One item booked: its row is there, its journal file is gone and IsNewCredit tells of it.
    ''' </summary>
    Public Sub AssertBooked(ByVal condition As String)
        Assert.True(Booked(condition, 1), condition)
        Assert.True(WaitFor(Function() Journals().Length = 0, 5))
        Assert.Equal("true", Soap("IsNewCredit"))
    End Sub

    Public Sub StopFrontEnd()
        _FrontEnd.Kill()
        _FrontEnd.WaitForExit()
    End Sub

    ''' <summary>
    ''' Stops the service as its users do, which runs OnStop, and tells whether it ended.
    ''' </summary>
    Public Function StopService() As Boolean
        Dim lockFile As String = Path.Combine(Folder, "service.lock")
        If _Service Is Nothing OrElse _Service.HasExited Then Return True
        If File.Exists(lockFile) Then
            Process.Start("kill", File.ReadAllText(lockFile).Trim).WaitForExit()
        Else
            _Service.Kill()
        End If
        Return _Service.WaitForExit(60000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not StopService() Then _Service.Kill()
        If _FrontEnd IsNot Nothing AndAlso Not _FrontEnd.HasExited Then StopFrontEnd()
        If _SerialDevices IsNot Nothing Then
            Process.Start("kill", "-TERM -- -" & _SerialDevices.Id).WaitForExit()
            _SerialDevices.WaitForExit(10000)
        End If
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Puts an item into a stand-in device (shared/DEVICES.md), making the device present.
    ''' </summary>
    Public Sub Put(ByVal device As String, ByVal item As String)
        File.AppendAllText(Path.Combine(Devices, device), item & vbLf)
    End Sub

    Public Sub Plug(ByVal device As String)
        File.AppendAllText(Path.Combine(Devices, device), "")
    End Sub

    ''' <summary>
    ''' Calls a SOAP operation of ICommunication with its arguments as name, value pairs, and gives
    ''' the text of its result ("" for a Sub). A fault throws.
    ''' </summary>
    Public Function Soap(ByVal operation As String, ByVal ParamArray arguments() As String) As String
        Dim body As New StringBuilder
        For i As Integer = 0 To arguments.Length - 1 Step 2
            body.Append("<" & arguments(i) & ">" & SecurityElement.Escape(arguments(i + 1)) & "</" & arguments(i) & ">")
        Next
        Using client As New WebClient
            client.Headers("Content-Type") = "text/xml; charset=utf-8"
            client.Headers("SOAPAction") = """http://BookingKiosk/ICommunication/" & operation & """"
            Dim reply As String = client.UploadString("http://localhost:" & Port & "/BookingKiosk",
                "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body><" & operation & " xmlns=""http://BookingKiosk"">" &
                body.ToString & "</" & operation & "></s:Body></s:Envelope>")
            Return Regex.Match(reply, "<" & operation & "Result>(.*?)</" & operation & "Result>").Groups(1).Value
        End Using
    End Function

    ''' <summary>
    ''' The service's log, all days.
    ''' </summary>
    Public Function Log() As String
        Dim text As New StringBuilder
        For Each f As String In Directory.GetFiles(Folder, "Kiosk*.log")
            Using reader As New StreamReader(New FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                text.Append(reader.ReadToEnd)
            End Using
        Next
        Return text.ToString
    End Function

    Public Function Journals() As String()
        Return Directory.GetFiles(Path.Combine(Folder, "KioskJournal"))
    End Function

    ''' <summary>
    ''' Waits up to the seconds given for the condition; an exception counts as not yet.
    ''' </summary>
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim until As Date = Date.Now.AddSeconds(seconds)
        Do
            Try
                If condition() Then Return True
            Catch
            End Try
            Threading.Thread.Sleep(200)
        Loop While Date.Now < until
        Return False
    End Function

End Class
