' Drives a USB HID coin acceptor from a timer. Every 250 ms the poll either searches for the
' device by vendor and product ID, when none is open, or writes an output report holding the
' current command byte and a sequence number and then reads the reply asynchronously. The reply
' handler checks that the echoed sequence matches, advances it, and raises Stacked with a
' denomination when the reply reports a coin. A failed send, a failed receive or a matching device
' removal closes the three handles and clears the detected flag, so the next poll searches again.
' close schedules a shutdown that sends disable commands, waits for outstanding reads and then
' closes the handles.
Imports System.Timers
Imports System.Runtime.InteropServices


Public Class clHw200Coin
    Private _Log As libBookingKiosk.BookingLog
    ''' <summary>
    ''' Sequence number placed in byte 5 of each output report. A reply is acted on only if it
    ''' echoes this value, and the value then advances by one, wrapping from 255 to 0.
    ''' </summary>
    Private _Sequence As Byte
    Private _SequenceNumOfLast As Byte
    ''' <summary>
    ''' Starts True and is set False when a reply's sequence does not match, which stops sent
    ''' reports being logged until a matching reply arrives.
    ''' </summary>
    Private _InSequence As Boolean = True
    ''' <summary>
    ''' Command byte sent in byte 1 of every output report. Only bit 0 is changed, by
    ''' EnableCoinAcceptor.
    ''' </summary>
    Private _Command As Byte
    ''' <summary>
    ''' Once Shutdown_Tick sets this, PollTimer_Tick no longer restarts the poll timer.
    ''' </summary>
    Private _ShutingDown As Boolean
    Private _Enabled As Boolean
    Private _Running As Boolean
    Private _ReverseLogic As Boolean
    Private _PollTimer As System.Timers.Timer = New System.Timers.Timer
    Private _ShutDownTimer As System.Timers.Timer = New System.Timers.Timer
    Private _ShutDownCount As Integer = 0
    ''' <summary>
    ''' Counts asynchronous input reads that have started and not finished. It is incremented before
    ''' BeginInvoke and decremented in GetInputReportData's Finally, and Shutdown_Tick waits for it
    ''' to reach zero.
    ''' </summary>
    Private _PendingReads As Integer = 0
    ''' <summary>
    ''' Held for the whole of each poll tick, so two ticks never run ReadAndWriteToDevice at the
    ''' same time.
    ''' </summary>
    Private _lock As New System.Threading.Mutex

    Private DeviceNotificationHandle As IntPtr
    Private ExclusiveAccess As Boolean
    ''' <summary>
    ''' Opened with no access rights and used for attribute, capability and feature-report calls.
    ''' ReadHandle and WriteHandle carry the input and output reports.
    ''' </summary>
    Private HIDHandle As Integer
    Private HIDUsage As String
    Private MyDeviceDetected As Boolean
    Private MyDevicePathName As String

    Private MyHID As Hid = New Hid

    Private ReadHandle As Integer
    Private WriteHandle As Integer

    Private MyDeviceManagement As New DeviceManagement


    '
    ' Coin events
    '

    Public Event Stacked(ByVal Denomination As CoinDenominationsEnum)

    ' Delegate marshaling thread to main form
    Private Delegate Sub MarshalToForm(ByVal action As String, ByVal textToAdd As String)

    ' Delegate used for reading input reports
    Private Delegate Sub ReadInputReportDelegate( _
            ByVal readHandle As Integer, _
            ByVal hidHandle As Integer, _
            ByVal writeHandle As Integer, _
            ByRef myDeviceDetected As Boolean, _
            ByRef readBuffer() As Byte, _
            ByRef success As Boolean)

    ''' <summary>
    ''' On a removal message whose device path matches the open device, closes all three handles and
    ''' clears MyDeviceDetected, so the next poll tick calls FindTheHid again.
    ''' </summary>
    Friend Sub OnDeviceChange(ByVal m As System.Windows.Forms.Message)
        Try
            If m.WParam.ToInt32 = &H8000 Then
                ' Device arrival
                If MyDeviceManagement.DeviceNameMatch(m, MyDevicePathName) Then
                End If
            ElseIf m.WParam.ToInt32 = &H8004 Then
                ' Device removal
                If MyDeviceManagement.DeviceNameMatch(m, MyDevicePathName) Then
                    FileIOApiDeclarations.CloseHandle(HIDHandle)
                    FileIOApiDeclarations.CloseHandle(ReadHandle)
                    FileIOApiDeclarations.CloseHandle(WriteHandle)
                    MyDeviceDetected = False
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Function FindTheHid() As Boolean
        Dim DeviceFound As Boolean
        ' Holds 128 path slots, and the search loop below visits indexes 0 to 127.
        Dim DevicePathName(127) As String
        Dim HidGuid As System.Guid
        Dim LastDevice As Boolean
        Dim MemberIndex As Integer
        Dim MyProductID As Short
        Dim MyVendorID As Short
        Dim Result As Boolean
        Dim Security As FileIOApiDeclarations.SECURITY_ATTRIBUTES

        Try
            HidGuid = Guid.Empty
            LastDevice = False
            MyDeviceDetected = False

            Security.lpSecurityDescriptor = 0
            ' CInt(True) is -1 in Visual Basic, a nonzero value that the API reads as true.
            Security.bInheritHandle = CInt(True)
            Security.nLength = Len(Security)

            ' A device is accepted only when both its vendor ID and its product ID equal these
            ' values.
            MyVendorID = &HCE5
            MyProductID = 1

            HidApiDeclarations.HidD_GetHidGuid(HidGuid)

            DeviceFound = MyDeviceManagement.FindDeviceFromGuid(HidGuid, DevicePathName)

            If DeviceFound Then
                MemberIndex = 0
                Do
                    ' Opens with access 0, which is enough to query attributes. Share mode 3
                    ' allows shared reading and writing, and creation mode 3 opens only an
                    ' existing device.
                    HIDHandle = FileIOApiDeclarations.CreateFile(DevicePathName(MemberIndex), 0, 3, Security, 3, 0, 0)

                    If HIDHandle <> -1 Then
                        MyHID.DeviceAttributes.Size = Marshal.SizeOf(MyHID.DeviceAttributes)
                        Result = HidApiDeclarations.HidD_GetAttributes(HIDHandle, MyHID.DeviceAttributes)

                        If Result Then
                            ' On a match, HIDHandle stays open and the loop ends. Every handle
                            ' that does not match is closed before the next path is tried.
                            If (MyHID.DeviceAttributes.VendorID = MyVendorID) And (MyHID.DeviceAttributes.ProductID = MyProductID) Then
                                MyDeviceDetected = True
                                MyDevicePathName = DevicePathName(MemberIndex)
                            Else
                                MyDeviceDetected = False
                                Result = FileIOApiDeclarations.CloseHandle(HIDHandle)
                            End If
                        Else
                            MyDeviceDetected = False
                            Result = FileIOApiDeclarations.CloseHandle(HIDHandle)
                        End If
                    End If

                    MemberIndex = MemberIndex + 1
                Loop Until (MyDeviceDetected Or (MemberIndex = UBound(DevicePathName) + 1))
            End If

            If MyDeviceDetected Then
                MyHID.Capabilities = MyHID.GetDeviceCapabilities(HIDHandle)
                HIDUsage = MyHID.GetHIDUsage(MyHID.Capabilities)

                ' The read handle requests generic read with the overlapped flag (&H40000000 in
                ' the flags argument), and the write handle requests generic write only. Both open
                ' the path found above.
                ReadHandle = FileIOApiDeclarations.CreateFile(MyDevicePathName, &H80000000, 3, Security, 3, &H40000000, 0)
                WriteHandle = FileIOApiDeclarations.CreateFile(MyDevicePathName, &H40000000, 3, Security, 3, 0, 0)

                ' Discards input reports already buffered for the device, so the first read
                ' returns a report that arrives after this point.
                MyHID.FlushQueue(ReadHandle)
            End If

            ' If an exception occurs, the function falls through and returns False, the default
            ' Boolean.
            Return MyDeviceDetected
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Writes a zeroed feature report of the device's feature length, with byte 0 as report ID 0,
    ''' then reads a feature report back and formats each byte after the ID as two hex digits.
    ''' Nothing happens when the feature length is 0.
    ''' </summary>
    Private Sub ExchangeFeatureReports()
        Dim ByteValue As String
        Dim Count As Integer
        Dim InFeatureReportBuffer() As Byte
        Dim OutFeatureReportBuffer() As Byte
        Dim Success As Boolean
        Dim myInFeatureReport As Hid.InFeatureReport
        Dim myOutFeatureReport As Hid.OutFeatureReport

        Try
            myInFeatureReport = New Hid.InFeatureReport
            myOutFeatureReport = New Hid.OutFeatureReport

            InFeatureReportBuffer = Nothing

            If MyHID.Capabilities.FeatureReportByteLength > 0 Then
                ReDim OutFeatureReportBuffer(MyHID.Capabilities.FeatureReportByteLength - 1)

                OutFeatureReportBuffer(0) = 0

                Success = myOutFeatureReport.Write(OutFeatureReportBuffer, HIDHandle)

                If Success Then
                    For Count = 1 To UBound(OutFeatureReportBuffer)
                        ' Hex gives no leading zero, so single-digit values are padded; for
                        ' example, 10 gives "A", which becomes "0A".
                        If Len(Hex(OutFeatureReportBuffer(Count))) < 2 Then
                            ByteValue = "0" & Hex(OutFeatureReportBuffer(Count))
                        Else
                            ByteValue = Hex(OutFeatureReportBuffer(Count))
                        End If
                    Next Count
                End If

                If MyHID.Capabilities.FeatureReportByteLength > 0 Then
                    ReDim InFeatureReportBuffer(MyHID.Capabilities.FeatureReportByteLength - 1)
                End If

                myInFeatureReport.Read(ReadHandle, HIDHandle, WriteHandle, MyDeviceDetected, InFeatureReportBuffer, Success)

                If Success Then
                    For Count = 1 To UBound(InFeatureReportBuffer)
                        If Len(Hex(InFeatureReportBuffer(Count))) < 2 Then
                            ByteValue = "0" & Hex(InFeatureReportBuffer(Count))
                        Else
                            ByteValue = Hex(InFeatureReportBuffer(Count))
                        End If
                    Next Count
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sends one command and starts the read of its reply without waiting for it. It is called by
    ''' ReadAndWriteToDevice on each poll and repeatedly by Shutdown_Tick.
    ''' </summary>
    Private Sub ExchangeInputAndOutputReports()
        Dim Success As Boolean
        Dim ar As IAsyncResult
        Dim InputReportBuffer() As Byte
        Dim myInputReport As Hid.InputReport
        Dim myOutputReport As Hid.OutputReport
        Dim MyReadInputReportDelegate As ReadInputReportDelegate
        Dim OutputReportBuffer() As Byte
        Dim LogText As String
        Dim SentByte As Byte

        Try
            Success = False

            If (ReadHandle <> -1) And (WriteHandle <> -1) Then
                ' Report layout: byte 0 is report ID 0, byte 1 the command, bytes 2 to 4 zero,
                ' byte 5 the sequence. For example, enabled without reverse logic at sequence 7
                ' gives 0,1,0,0,0,7, followed by zeros up to the report length.
                ReDim OutputReportBuffer(MyHID.Capabilities.OutputReportByteLength - 1)

                OutputReportBuffer(0) = 0
                OutputReportBuffer(1) = _Command
                OutputReportBuffer(2) = 0
                OutputReportBuffer(3) = 0
                OutputReportBuffer(4) = 0
                OutputReportBuffer(5) = _Sequence

                myOutputReport = New Hid.OutputReport
                Success = myOutputReport.Write(OutputReportBuffer, WriteHandle)

                If Success Then
                    ' While out of sequence the same sequence number is resent, and those repeats
                    ' are not logged.
                    If _InSequence Then
                        LogText = ""
                        For Each SentByte In OutputReportBuffer
                            LogText = LogText & SentByte.ToString & ","
                        Next
                        _Log.AddEntry(BookingLog.LogSource.CoinAcceptor, "sent: " & LogText)
                    End If
                Else
                    _Log.AddEntry(BookingLog.LogSource.CoinAcceptor, "Bad Send")
                    ' Clearing MyDeviceDetected makes the next poll call FindTheHid again. No reply
                    ' is read for a report that was not sent.
                    FileIOApiDeclarations.CloseHandle(HIDHandle)
                    FileIOApiDeclarations.CloseHandle(WriteHandle)
                    FileIOApiDeclarations.CloseHandle(ReadHandle)
                    MyDeviceDetected = False
                    Exit Sub
                End If

                ' Reset because Success is passed ByRef into the read delegate below.
                Success = False

                ' Sized to the device's input report length. GetInputReportData reads indexes 1, 4
                ' and 5 of it.
                ReDim InputReportBuffer(MyHID.Capabilities.InputReportByteLength - 1)

                myInputReport = New Hid.InputReport
                MyReadInputReportDelegate = New ReadInputReportDelegate(AddressOf myInputReport.Read)

                ' The read runs on a thread-pool thread, and GetInputReportData handles the reply
                ' there. It can finish after the poll has released the mutex, so it may overlap
                ' the next poll. Shutdown waits for every read counted here before it closes the
                ' handles.
                System.Threading.Interlocked.Increment(_PendingReads)
                ' The ByRef arguments are not filled in here. The buffer, Success and the detected
                ' flag come back through EndInvoke in GetInputReportData.
                ar = MyReadInputReportDelegate.BeginInvoke(ReadHandle, HIDHandle, WriteHandle, MyDeviceDetected, InputReportBuffer, Success, New AsyncCallback(AddressOf GetInputReportData), MyReadInputReportDelegate)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Completion callback for the read started in ExchangeInputAndOutputReports. EndInvoke returns
    ''' the filled buffer and the success flag, and writes the device-detected result straight into
    ''' MyDeviceDetected.
    ''' </summary>
    Private Sub GetInputReportData(ByVal ar As IAsyncResult)
        Dim Success As Boolean
        Dim Denomination As CoinDenominationsEnum
        Dim InputReportBuffer() As Byte
        Dim MyReadInputReportDelegate As ReadInputReportDelegate
        Dim LogText As String
        Dim ReceivedByte As Byte

        Try
            InputReportBuffer = Nothing

            MyReadInputReportDelegate = CType(ar.AsyncState, ReadInputReportDelegate)
            MyReadInputReportDelegate.EndInvoke(MyDeviceDetected, InputReportBuffer, Success, ar)

            If ar.IsCompleted And Success Then
                ' A reply with any other sequence is ignored apart from clearing _InSequence, and
                ' _Sequence is left unchanged.
                If _Sequence = InputReportBuffer(5) Then
                    LogText = ""
                    For Each ReceivedByte In InputReportBuffer
                        LogText = LogText & ReceivedByte.ToString & ","
                    Next
                    _Log.AddEntry(BookingLog.LogSource.CoinAcceptor, "recv: " & LogText)

                    _InSequence = True
                    ' Example: 254 becomes 255, and 255 wraps to 0 instead of overflowing the
                    ' Byte.
                    If _Sequence < 255 Then
                        _Sequence = CByte(_Sequence + 1)
                    Else
                        _Sequence = 0
                    End If

                    ' A reply with 8 in byte 1 reports a coin, and byte 4 holds the coin's code.
                    If InputReportBuffer(1) = 8 Then
                        Select Case InputReportBuffer(4)
                            Case 1
                                Denomination = CoinDenominationsEnum.FiveCent
                            Case 2
                                Denomination = CoinDenominationsEnum.TenCent
                            Case 3
                                Denomination = CoinDenominationsEnum.TwentyFiveCent
                            Case 4
                                Denomination = CoinDenominationsEnum.HundredCent
                            Case 5
                                Denomination = CoinDenominationsEnum.OneCent
                            Case 6
                                Denomination = CoinDenominationsEnum.OneCent
                            Case Else
                                Denomination = CoinDenominationsEnum.BadCoin
                        End Select
                        ' Raised on the thread-pool thread running this callback, so handlers run
                        ' there too.
                        RaiseEvent Stacked(Denomination)
                        _SequenceNumOfLast = InputReportBuffer(5)
                    End If
                Else
                    _InSequence = False
                End If
            Else
                ' A failed or incomplete read closes all handles and clears detection, just as a
                ' failed send does.
                _Log.AddEntry(BookingLog.LogSource.CoinAcceptor, "Bad Receve")
                FileIOApiDeclarations.CloseHandle(HIDHandle)
                FileIOApiDeclarations.CloseHandle(WriteHandle)
                FileIOApiDeclarations.CloseHandle(ReadHandle)
                MyDeviceDetected = False
            End If
        Catch ex As Exception
            ' Exceptions here, including those thrown by Stacked handlers, are written to the
            ' Windows event log.
            EventLog.WriteEntry("Booking kiosk", "Coin Aceptor Error" & vbCrLf & ex.Message & vbCrLf & ex.ToString, EventLogEntryType.Error)
        Finally
            ' Runs on every path, so Shutdown_Tick's wait on _PendingReads can end.
            System.Threading.Interlocked.Decrement(_PendingReads)
        End Try
    End Sub

    ''' <summary>
    ''' Returns at once. Shutdown runs once, about 100 ms later on a timer thread, and
    ''' CoinAcceptorRunning turns False when the handles are closed.
    ''' </summary>
    Public Sub close()
        Try
            ' One-shot timer: AutoReset False makes Shutdown_Tick fire a single time.
            _ShutDownTimer.Interval = 100
            _ShutDownTimer.AutoReset = False
            AddHandler _ShutDownTimer.Elapsed, AddressOf Shutdown_Tick
            _ShutDownTimer.Enabled = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stores the log and starts the 250 ms poll as soon as the object is built.
    ''' </summary>
    Public Sub New(ByRef log As BookingLog)
        _Log = log
        Try
            Startup()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each tick does one of two things. It searches when no device is open, or it exchanges one
    ''' report pair; the first exchange after a successful search happens on the next tick.
    ''' </summary>
    Private Sub ReadAndWriteToDevice()
        Try
            If Not MyDeviceDetected Then
                MyDeviceDetected = FindTheHid()
            Else
                ExchangeInputAndOutputReports()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sends 21 disable commands (counts 0 to 20), each starting its own reply read. It then waits
    ''' for all pending reads before closing the handles and stopping device notifications.
    ''' </summary>
    Private Sub Shutdown_Tick(ByVal eventSender As Object, ByVal eventArgs As ElapsedEventArgs)
        Try
            _ShutingDown = True
            _PollTimer.Stop()

            Do While _ShutDownCount < 21
                ' Setting EnableCoinAcceptor to False also clears _Running, before the handles are
                ' closed.
                EnableCoinAcceptor = False
                ExchangeInputAndOutputReports()
                _ShutDownCount = _ShutDownCount + 1
            Loop

            If _ShutDownCount > 20 Then
                ' Sleeps in 10 ms steps until every counted read has finished, so no callback uses
                ' a handle after it is closed.
                Do While _PendingReads > 0
                    System.Threading.Thread.Sleep(10)
                Loop
                ' Handle fields start at 0, so a zero value means no open ever assigned it, and it
                ' is not closed.
                If HIDHandle <> 0 Then
                    FileIOApiDeclarations.CloseHandle(HIDHandle)
                End If
                If ReadHandle <> 0 Then
                    FileIOApiDeclarations.CloseHandle(ReadHandle)
                End If
                If WriteHandle <> 0 Then
                    FileIOApiDeclarations.CloseHandle(WriteHandle)
                End If
                MyDeviceManagement.StopReceivingDeviceNotifications(DeviceNotificationHandle)
                _Running = False
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Startup()
        Try
            MyHID = New Hid
            _PollTimer.Interval = 250
            AddHandler _PollTimer.Elapsed, AddressOf PollTimer_Tick
            _PollTimer.Start()
            _Running = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stops the timer while the work runs, so a slow exchange does not cause overlapping ticks.
    ''' The timer restarts afterwards unless shutdown has begun.
    ''' </summary>
    Private Sub PollTimer_Tick(ByVal eventSender As Object, ByVal eventArgs As ElapsedEventArgs)
        Try
            _lock.WaitOne()
            _PollTimer.Stop()
            ReadAndWriteToDevice()
            If Not _ShutingDown Then
                _PollTimer.Start()
            End If
            _lock.ReleaseMutex()
        Catch ex As Exception
            ' The mutex is also released on the error path, so one failing tick does not block
            ' later ticks.
            _lock.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Composes message and caption text from the module name and the exception's message and
    ''' throwing method.
    ''' </summary>
    Public Shared Sub HandleException(ByVal moduleName As String, ByVal e As Exception)
        Dim Message As String
        Dim Caption As String
        Try
            Message = "Exception: " & e.Message & vbCrLf & "Module: " & moduleName & vbCrLf & "Method: " & e.TargetSite.Name
            Caption = "Unexpected Exception"
        Finally
        End Try
    End Sub

    Public ReadOnly Property CoinAcceptorRunning() As Boolean
        Get
            Return _Running
        End Get
    End Property

    ''' <summary>
    ''' Sets or clears bit 0 of the command byte, inverted when ReverseEnableLogic is True. For
    ''' example, starting from command 0, enabling gives 1 normally and 0 with reverse logic. The
    ''' new command goes out on the next exchange.
    ''' </summary>
    Public WriteOnly Property EnableCoinAcceptor() As Boolean
        Set(ByVal value As Boolean)
            _Enabled = value
            If _Enabled Then
                If _ReverseLogic Then
                    _Command = CByte(_Command And &HFE)
                Else
                    _Command = CByte(_Command Or 1)
                End If
                _Running = True
            Else
                If _ReverseLogic Then
                    _Command = CByte(_Command Or 1)
                Else
                    _Command = CByte(_Command And &HFE)
                End If
                _Running = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read only when EnableCoinAcceptor is set, so it must be set first to take effect. Changing
    ''' it later leaves the current command byte as it is.
    ''' </summary>
    Public Property ReverseEnableLogic() As Boolean
        Get
            Return _ReverseLogic
        End Get
        Set(ByVal value As Boolean)
            _ReverseLogic = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the same flag as CoinAcceptorRunning.
    ''' </summary>
    Public ReadOnly Property Running() As Boolean
        Get
            Return _Running
        End Get
    End Property

    '
    ' Coin dispensor denominations
    '
    Public Enum CoinDenominationsEnum As Integer
        ''' <summary>
        ''' Device codes 1 to 4 in byte 4 map to the values 1 to 4 here, codes 5 and 6 both map to
        ''' OneCent (0), and any other code maps to BadCoin (-1).
        ''' </summary>
        BadCoin = -1
        OneCent = 0
        FiveCent = 1
        TenCent = 2
        TwentyFiveCent = 3
        HundredCent = 4
    End Enum

End Class
