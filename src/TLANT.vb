Imports System.Runtime.InteropServices

''' <summary>
''' The function type that ANT_DLL calls back: the response function gets the channel and the
''' response's message ID, the channel event function the channel and the event code.
''' </summary>
<UnmanagedFunctionPointer(CallingConvention.Cdecl)>
Public Delegate Function ANTCallBack(ByVal ucANTChannel As Byte, ByVal ucEvent As Byte) As Integer

''' <summary>
''' The buffers that clsANT's callbacks fill, and the routine that reads a scale's measurements
''' through them.
''' </summary>
Public Module TLANT

    ''' <summary>
    ''' The buffer handed to ANT_DLL for both callbacks: byte 0 the channel, then the message data.
    ''' </summary>
    Public gaEventData(clsANT.ANT_EVENT_BUFFER_SIZE - 1) As Byte
    ''' <summary>
    ''' 64 slots of ANT_EVENT_BUFFER_SIZE bytes that DefaultChannelEventFunc fills with received
    ''' packets; a slot whose channel byte is &amp;HFF is free.
    ''' </summary>
    Public gaBroadcastEventData() As Byte = Enumerable.Repeat(CByte(&HFF), ANT_EVENT_SLOTS * clsANT.ANT_EVENT_BUFFER_SIZE).ToArray()
    Public gaTxSuccess As Byte
    Public gaLastResponseChannel As Byte
    Public gaLastResponseMsgID As Byte
    Public gaLastEventChannel As Byte
    Public gaLastEvent As Byte

    Public Const ANT_EVENT_SLOTS As Integer = 64
    Public Const ANT_CHANNEL As Byte = 0
    Public Const ANT_USB_BAUD_RATE As Integer = 57600
    ''' <summary>
    ''' ReadScaleMeasurements stops when no packet has come for this long.
    ''' </summary>
    Public Const ANT_READ_TIMEOUT As Integer = 30000
    Public Const ANT_NO_STICK As String = "No ANT USB stick was found."

    ' The delegates ANT_DLL holds: kept here so the garbage collector leaves them alone.
    Private gANTResponseFunc As ANTCallBack
    Private gANTChannelEventFunc As ANTCallBack

    ''' <summary>
    ''' Opens the ANT channel with clsANT's defaults and decodes the packets it receives as
    ''' measurements in theFormat, until the scale's closing reply or theTimeout milliseconds
    ''' without a packet. Returns the valid measurements, or Nothing (after a message) when there
    ''' is no stick.
    ''' </summary>
    Public Function ReadScaleMeasurements(ByVal theFormat As TLConstants.CollectorMeasurementFormats,
                                          Optional ByVal theTimeout As Integer = ANT_READ_TIMEOUT) As List(Of clsCollectorMeasurement)
        Dim result As New List(Of clsCollectorMeasurement)
        Dim meas As clsCollectorMeasurement
        Dim received As New List(Of Byte())
        Dim hEventData As GCHandle
        Dim idle As Stopwatch
        Dim offset As Integer
        Dim done As Boolean = False

        Try
            If clsANT.ANT_Init(0, ANT_USB_BAUD_RATE) = 0 Then
                MsgBox(ANT_NO_STICK, MsgBoxStyle.Exclamation)
                Return Nothing
            End If
        Catch ex As Exception
            ' DllNotFoundException or EntryPointNotFoundException: no driver, so no stick.
            MsgBox(ANT_NO_STICK, MsgBoxStyle.Exclamation)
            Return Nothing
        End Try

        For offset = 0 To gaBroadcastEventData.Length - 1 Step clsANT.ANT_EVENT_BUFFER_SIZE
            gaBroadcastEventData(offset) = &HFF
        Next
        hEventData = GCHandle.Alloc(gaEventData, GCHandleType.Pinned)
        gANTResponseFunc = AddressOf clsANT.DefaultResponseFunc
        gANTChannelEventFunc = AddressOf clsANT.DefaultChannelEventFunc
        Try
            clsANT.ANT_AssignResponseFunction(gANTResponseFunc, hEventData.AddrOfPinnedObject())
            clsANT.ANT_AssignChannelEventFunction(ANT_CHANNEL, gANTChannelEventFunc, hEventData.AddrOfPinnedObject())
            ' A receive channel on network 0 that takes any device (ID 0, 0, 0).
            clsANT.ANT_AssignChannel(ANT_CHANNEL, 0, 0)
            clsANT.ANT_SetChannelId(ANT_CHANNEL, 0, 0, 0)
            clsANT.ANT_SetChannelPeriod(ANT_CHANNEL, CInt(clsANT.DEFAULT_CHANNEL_MESSAGE_PERIOD))
            clsANT.ANT_SetChannelSearchTimeout(ANT_CHANNEL, clsANT.DEFAULT_RX_SEARCH_TIMEOUT)
            clsANT.ANT_SetChannelRFFreq(ANT_CHANNEL, clsANT.DEFAULT_RADIO_CHANNEL)
            clsANT.ANT_SetTransmitPower(clsANT.DEFAULT_RADIO_TX_POWER)
            clsANT.ANT_OpenChannel(ANT_CHANNEL)

            meas = New clsCollectorMeasurement(theFormat, 0)
            idle = Stopwatch.StartNew()
            Do
                Threading.Thread.Sleep(5)
                ' The driver's thread writes a slot's channel byte before its data: once a packet
                ' shows, wait 1 ms before taking it.
                If Enumerable.Range(0, ANT_EVENT_SLOTS).Any(Function(n) gaBroadcastEventData(n * clsANT.ANT_EVENT_BUFFER_SIZE) <> &HFF) Then
                    Threading.Thread.Sleep(1)
                    idle.Restart()
                End If
                ' Take every filled slot in one quick sweep, then decode. The callback fills the
                ' lowest free slot, so slots freed together fill again in the order packets come.
                received.Clear()
                For offset = 0 To gaBroadcastEventData.Length - 1 Step clsANT.ANT_EVENT_BUFFER_SIZE
                    If gaBroadcastEventData(offset + clsANT.ANT_EVENT_BUFFER_CHANNEL_OFFSET) <> &HFF Then
                        Dim packet(clsANT.ANT_EVENT_BUFFER_DATA_OFFSET + 7) As Byte
                        Array.Copy(gaBroadcastEventData, offset, packet, 0, packet.Length)
                        gaBroadcastEventData(offset + clsANT.ANT_EVENT_BUFFER_CHANNEL_OFFSET) = &HFF
                        received.Add(packet)
                    End If
                Next
                For Each packet As Byte() In received
                    If Not meas.AddData(packet) Then
                        ' A refused packet ends this measurement; it may start the next one.
                        meas = New clsCollectorMeasurement(theFormat, 0)
                        meas.AddData(packet)
                    End If
                    If meas.MeasureComplete Then
                        If meas.Valid Then result.Add(meas)
                        Select Case meas.MeasurementStatus
                            Case clsCollectorMeasurement.MEAS_REPLY_STATUS.MEAS_REPLY_LAST,
                                 clsCollectorMeasurement.MEAS_REPLY_STATUS.MEAS_REPLY_NONE,
                                 clsCollectorMeasurement.MEAS_REPLY_STATUS.MEAS_REPLY_NO_USER_MATCH
                                done = True
                                Exit For
                        End Select
                        meas = New clsCollectorMeasurement(theFormat, 0)
                    End If
                Next
            Loop Until done OrElse idle.ElapsedMilliseconds >= theTimeout

            clsANT.ANT_CloseChannel(ANT_CHANNEL)
        Finally
            clsANT.ANT_Close()
            hEventData.Free()
        End Try

        Return result
    End Function

End Module
