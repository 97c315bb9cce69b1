' Declares the constants and native entry points needed to drive an ANT radio through the
' unmanaged ANT_DLL.dll, plus two shared callback handlers for its responses and channel events.
' The constants describe the serial message frame, message IDs and payload sizes, channel
' parameter and status bits, capability bits, and event and error codes that pass through those
' entry points as plain bytes. DefaultResponseFunc and DefaultChannelEventFunc take a channel byte
' and a code byte and record them in shared variables. The event handler also appends received
' broadcast and burst data from gaEventData into slots of gaBroadcastEventData, where a slot is
' free when its first byte is &HFF. With Option Explicit On, every variable used here must be
' declared before use.
Option Explicit On 

Imports System.Runtime.InteropServices

''' <summary>
''' Holds only Shared and Const members apart from the disposed flag, so callers can use everything
''' here without creating an instance.
''' </summary>
Public Class clsANT
    Implements IDisposable

    ''' <summary>
    ''' To detect redundant calls to Dispose
    ''' </summary>
    Private disposed As Boolean = False

    ''' <summary>
    ''' Has no As clause, so its type comes from the literal and it is an Integer; the unit of 300
    ''' is not given here.
    ''' </summary>
    Public Const RESPONSE_WAIT_TIME = 300

    ''' <summary>
    ''' Layout of one slot in gaBroadcastEventData: byte 0 holds the channel number and the data
    ''' starts at byte 1. Slot n begins at n * ANT_EVENT_BUFFER_SIZE.
    ''' </summary>
    Public Const ANT_EVENT_BUFFER_CHANNEL_OFFSET = 0
    Public Const ANT_EVENT_BUFFER_DATA_OFFSET = 1
    ''' <summary>
    ''' Each slot is 18 bytes, but DefaultChannelEventFunc fills only the first 9 (channel plus 8
    ''' data bytes), so bytes 9 to 17 of a slot are not written there.
    ''' </summary>
    Public Const ANT_EVENT_BUFFER_SIZE = 18

    '-----------------------------------------------------------------------------
    '* ANT Radio Constants
    '-----------------------------------------------------------------------------
    Public Const CLOCK_FREQUENCY As Integer = 32768             'RF Clock Frequency

    '** ANT Storage Mask Bits
    Public Const RADIO_TX_POWER_MASK As Integer = &H3

    ''' <summary>
    ''' These four levels fill exactly the two bits of RADIO_TX_POWER_MASK, so value And
    ''' RADIO_TX_POWER_MASK always gives one of them; DEFAULT_RADIO_TX_POWER (&amp;H3) equals
    ''' RADIO_TX_POWER_0DB.
    ''' </summary>
    Public Const RADIO_TX_POWER_MINUS20DB As Integer = &H0
    Public Const RADIO_TX_POWER_MINUS10DB As Integer = &H1
    Public Const RADIO_TX_POWER_MINUS5DB As Integer = &H2
    Public Const RADIO_TX_POWER_0DB As Integer = &H3

    Public Const DEFAULT_CHANNEL_MESSAGE_FREQUENCY As Integer = &H4
    ''' <summary>
    ''' Declared as Double while the other defaults are Integer. Its value equals CLOCK_FREQUENCY /
    ''' DEFAULT_CHANNEL_MESSAGE_FREQUENCY, that is 32768 / 4 = 8192.
    ''' </summary>
    Public Const DEFAULT_CHANNEL_MESSAGE_PERIOD As Double = 8192.0
    Public Const DEFAULT_RADIO_TX_POWER As Integer = &H3
    Public Const DEFAULT_RADIO_CHANNEL As Integer = 66
    Public Const DEFAULT_RX_SEARCH_TIMEOUT As Integer = &HC

    '** ANT_ID location
    Public Const ANT_ID_SIZE As Integer = 4
    ''' <summary>
    ''' Offsets into the 4-byte ANT_ID. The device number is split low byte first, so a number such
    ''' as 300 is stored as 44 at offset 0 and 1 at offset 1 (1 * 256 + 44 = 300).
    ''' </summary>
    Public Const ANT_ID_TRANS_TYPE_OFFSET As Integer = 3
    Public Const ANT_ID_DEVICE_TYPE_OFFSET As Integer = 2
    Public Const ANT_ID_DEVICE_NUMBER_HIGH_OFFSET As Integer = 1
    Public Const ANT_ID_DEVICE_NUMBER_LOW_OFFSET As Integer = 0

    '** ANT_ID DEVICE_TYPE bit fields
    Public Const ANT_ID_DEVICE_TYPE_PAIRING_FLAG As Integer = &H80

    '** ASSIGN_CHANNEL parameters
    Public Const PARAMETER_TX_NOT_RX As Integer = &H10
    ''' <summary>
    ''' These flags are separate bits meant to be OR'd into one channel type byte.
    ''' PARAMETER_NO_TX_GUARD_BAND and PARAMETER_ALWAYS_RX_WILD_CARD_SEARCH_ID share &amp;H40, so a
    ''' byte with that bit set matches both names.
    ''' </summary>
    Public Const PARAMETER_SHARED_CHANNEL As Integer = &H20
    Public Const PARAMETER_NO_TX_GUARD_BAND As Integer = &H40
    Public Const PARAMETER_ALWAYS_RX_WILD_CARD_SEARCH_ID As Integer = &H40
    Public Const PARAMETER_RSSI_CHANNEL As Integer = &H80

    '** CHANNEL_STATUS masks
    Public Const STATUS_CHANNEL_STATE_MASK As Integer = &H3
    ''' <summary>
    ''' The channel state is the low two bits of a status byte. For example, a status of &amp;H13
    ''' And STATUS_CHANNEL_STATE_MASK gives 3, which is STATUS_TRACKING_CHANNEL; the upper bits are
    ''' ignored by this mask.
    ''' </summary>
    Public Const STATUS_UNASSIGNED_CHANNEL As Integer = &H0
    Public Const STATUS_ASSIGNED_CHANNEL As Integer = &H1
    Public Const STATUS_SEARCHING_CHANNEL As Integer = &H2
    Public Const STATUS_TRACKING_CHANNEL As Integer = &H3

    '*** CAPABILITIES bit fields
    Public Const CAPABILITIES_NO_RX_CHANNELS As Integer = &H1
    ''' <summary>
    ''' These bits and the Byte[2] and Byte[3] sets below reuse the same values (&amp;H1, &amp;H2,
    ''' and so on), so each must be tested against its own capabilities byte, not a merged value.
    ''' </summary>
    Public Const CAPABILITIES_NO_TX_CHANNELS As Integer = &H2
    Public Const CAPABILITIES_NO_RX_MESSAGES As Integer = &H4
    Public Const CAPABILITIES_NO_TX_MESSAGES As Integer = &H8
    Public Const CAPABILITIES_NO_ACKD_MESSAGES As Integer = &H10
    Public Const CAPABILITIES_NO_BURST_TRANSFER As Integer = &H20

    '*** Byte[2] CAPABILITIES bit fields
    Public Const CAPABILITIES_OVERUN_UNDERRUN As Integer = &H1
    Public Const CAPABILITIES_NETWORK_ENABLED As Integer = &H2
    Public Const CAPABILITIES_AP1_VERSION_2 As Integer = &H4
    Public Const CAPABILITIES_SERIAL_NUMBER_ENABLED As Integer = &H8
    Public Const CAPABILITIES_PER_CHANNEL_TX_POWER_ENABLED As Integer = &H10
    Public Const CAPABILITIES_LOW_PRIORITY_SEARCH_ENABLED As Integer = &H20
    Public Const CAPABILITIES_SENSRCORE_ENABLED As Integer = &H40
    Public Const CAPABILITIES_SEARCH_LIST_ENABLED As Integer = &H80

    '*** Byte[3] CAPABILITIES bit fields
    Public Const CAPABILITIES_LED_ENABLED As Integer = &H1
    Public Const CAPABILITIES_EXT_MESSAGE_ENABLED As Integer = &H2
    Public Const CAPABILITIES_SCAN_CHANNEL_ENABLED As Integer = &H4
    Public Const CAPABILITIES_TX_SEARCH_CMD_ENABLED As Integer = &H8

    '** Message Frame Definitions ********************************************
    Public Const CHANNEL_NUMBER_MASK As Integer = &H1F
    ''' <summary>
    ''' A channel byte for burst packets carries the channel in the low five bits
    ''' (CHANNEL_NUMBER_MASK) and a sequence field in the top three (SEQUENCE_NUMBER_MASK).
    ''' SEQUENCE_NUMBER_INC adds one step to that field. For example, channel 1 at the second step
    ''' is 1 Or &amp;H40 = &amp;H41, and SEQUENCE_LAST_MESSAGE sets the top bit.
    ''' </summary>
    Public Const SEQUENCE_NUMBER_MASK As Integer = &HE0
    Public Const SEQUENCE_NUMBER_INC As Integer = &H20
    Public Const SEQUENCE_NUMBER_ROLLOVER As Integer = &H60
    Public Const SEQUENCE_LAST_MESSAGE As Integer = &H80

    '** Error Codes from RESPONSE_NO_ERROR messages
    '* Message was received and processed successfully by the ANT Radio.
    Public Const RESPONSE_NO_ERROR As Integer = &H0

    '** Channel Event Codes
    Public Const EVENT_RX_SEARCH_TIMEOUT As Integer = &H1
    ''' <summary>
    ''' Event codes from 1 to &amp;H10 do not overlap the error codes (&amp;H15 to &amp;H51) or the
    ''' Rx event codes (&amp;H9A to &amp;HA8) declared here, so one Select Case on the event byte
    ''' can tell all three groups apart.
    ''' </summary>
    Public Const EVENT_RX_FAIL As Integer = &H2
    Public Const EVENT_TX As Integer = &H3
    Public Const EVENT_TRANSFER_RX_FAILED As Integer = &H4
    Public Const EVENT_TRANSFER_TX_COMPLETED As Integer = &H5
    Public Const EVENT_TRANSFER_TX_FAILED As Integer = &H6
    Public Const EVENT_CHANNEL_CLOSED As Integer = &H7
    Public Const EVENT_RX_FAIL_GO_TO_SEARCH As Integer = &H8
    Public Const EVENT_CHANNEL_COLLISION As Integer = &H9
    Public Const EVENT_TRANSFER_TX_START As Integer = &HA
    Public Const EVENT_TRANSFER_TX_COMPLETED_RSSI As Integer = &H10

    '** Function Error Codes from modError
    Public Const CHANNEL_IN_WRONG_STATE As Integer = &H15
    ''' <summary>
    ''' The error codes are not contiguous; values in the gaps, such as &amp;H17 or &amp;H1A to
    ''' &amp;H1E, have no name in this class.
    ''' </summary>
    Public Const CHANNEL_NOT_OPENED As Integer = &H16
    Public Const CHANNEL_ID_NOT_SET As Integer = &H18
    Public Const CLOSE_ALL_CHANNELS As Integer = &H19
    Public Const TRANSFER_IN_PROGRESS As Integer = &H1F
    Public Const TRANSFER_SEQUENCE_NUMBER_ERROR As Integer = &H20
    Public Const TRANSFER_IN_ERROR As Integer = &H21
    Public Const TRANSFER_BUSY As Integer = &H22
    Public Const INVALID_MESSAGE As Integer = &H28
    Public Const INVALID_NETWORK_NUMBER As Integer = &H29
    Public Const INVALID_LIST_ID As Integer = &H30
    Public Const INVALID_SCAN_TX_CHANNEL As Integer = &H31
    Public Const NVM_FULL_ERROR As Integer = &H40
    Public Const NVM_WRITE_ERROR As Integer = &H41
    Public Const NO_RESPONSE_MESSAGE As Integer = &H50
    Public Const RETURN_TO_MFG As Integer = &H51

    '*** Rx Event Codes
    Public Const EVENT_RX_BROADCAST As Integer = &H9A
    ''' <summary>
    ''' DefaultChannelEventFunc acts only on EVENT_RX_BROADCAST and EVENT_RX_BURST_PACKET from this
    ''' set; the extended, RSSI and BTH variants fall through its If without being copied.
    ''' </summary>
    Public Const EVENT_RX_ACKNOWLEDGED As Integer = &H9B
    Public Const EVENT_RX_BURST_PACKET As Integer = &H9C
    Public Const EVENT_RX_EXT_BROADCAST As Integer = &H9D
    Public Const EVENT_RX_EXT_ACKNOWLEDGED As Integer = &H9E
    Public Const EVENT_RX_EXT_BURST_PACKET As Integer = &H9F
    Public Const EVENT_RX_RSSI_BROADCAST As Integer = &HA0
    Public Const EVENT_RX_RSSI_ACKNOWLEDGED As Integer = &HA1
    Public Const EVENT_RX_RSSI_BURST_PACKET As Integer = &HA2
    Public Const EVENT_RX_BTH_BROADCAST As Integer = &HA3
    Public Const EVENT_RX_BTH_ACKNOWLEDGED As Integer = &HA4
    Public Const EVENT_RX_BTH_BURST_PACKET As Integer = &HA5
    Public Const EVENT_RX_BTH_EXT_BROADCAST As Integer = &HA6
    Public Const EVENT_RX_BTH_EXT_ACKNOWLEDGED As Integer = &HA7
    Public Const EVENT_RX_BTH_EXT_BURST_PACKET As Integer = &HA8

    '** NVM Commands
    Public Const NVM_CMD_FORMAT As Integer = &H0
    ''' <summary>
    ''' Sequential command codes from 0 to 5.
    ''' </summary>
    Public Const NVM_CMD_DUMP As Integer = &H1
    Public Const NVM_CMD_SET_DEFAULT_SECTOR As Integer = &H2
    Public Const NVM_CMD_END_SECTOR As Integer = &H3
    Public Const NVM_CMD_END_DUMP As Integer = &H4
    Public Const NVM_CMD_LOCK_NVM As Integer = &H5

    '-----------------------------------------------------------------------------
    '* Message Frame Definitions 
    '-----------------------------------------------------------------------------
    Public Const MESG_TX_SYNC As Integer = &HA4
    ''' <summary>
    ''' A frame starts with one of these sync bytes. MESG_TX_SYNC and MESG_RX_SYNC share the values
    ''' &amp;HA4 and &amp;HA5 with MESG_SEGA_WRITE_ID and EVENT_RX_BTH_BURST_PACKET, so a byte's
    ''' meaning depends on its position in the frame, not its value alone.
    ''' </summary>
    Public Const MESG_RX_SYNC As Integer = &HA5

    '*** Frame Sizes
    Public Const MESG_SIZE_OFFSET As Integer = 1
    ''' <summary>
    ''' Frame layout by offset: sync at 0, size at MESG_SIZE_OFFSET (1), message ID at
    ''' MESG_ID_OFFSET (2), then data from MESG_DATA_OFFSET (3), followed by one checksum byte.
    ''' </summary>
    Public Const MESG_ID_OFFSET As Integer = 2
    Public Const MESG_SYNC_SIZE As Integer = 1
    Public Const MESG_SIZE_SIZE As Integer = 1
    Public Const MESG_ID_SIZE As Integer = 1
    Public Const MESG_CHECKSUM_SIZE As Integer = 1
    Public Const MESG_MAX_DATA_SIZE As Integer = 17
    ''' <summary>
    ''' Worked values: MESG_HEADER_SIZE = 1 + 1 + 1 = 3, MESG_DATA_OFFSET = 3, MESG_FRAME_SIZE = 3 +
    ''' 1 = 4 (everything except data), and MESG_MAX_SIZE = 3 + 17 + 1 = 21 bytes for the largest
    ''' frame.
    ''' </summary>
    Public Const MESG_HEADER_SIZE As Integer = (MESG_SYNC_SIZE + MESG_SIZE_SIZE + MESG_ID_SIZE)
    Public Const MESG_DATA_OFFSET As Integer = (MESG_HEADER_SIZE)
    Public Const MESG_FRAME_SIZE As Integer = (MESG_HEADER_SIZE + MESG_CHECKSUM_SIZE)
    Public Const MESG_MAX_SIZE As Integer = (MESG_DATA_OFFSET + MESG_MAX_DATA_SIZE + MESG_CHECKSUM_SIZE)

    '*** Message Id's
    Public Const MESG_INVALID_ID As Integer = &H0
    ''' <summary>
    ''' Message IDs are single bytes. IDs from &amp;HA0 upward share values with the Rx event codes
    ''' (for example MESG_READ_SEGA_ID and EVENT_RX_RSSI_BROADCAST are both &amp;HA0), so they must
    ''' not be mixed in one lookup.
    ''' </summary>
    Public Const MESG_EVENT_ID As Integer = &H1
    Public Const MESG_VERSION_ID As Integer = &H3E
    Public Const MESG_RESPONSE_EVENT_ID As Integer = &H40
    Public Const MESG_UNASSIGN_CHANNEL_ID As Integer = &H41
    Public Const MESG_ASSIGN_CHANNEL_ID As Integer = &H42
    Public Const MESG_CHANNEL_MESG_PERIOD_ID As Integer = &H43
    Public Const MESG_CHANNEL_SEARCH_TIMEOUT_ID As Integer = &H44
    Public Const MESG_CHANNEL_RADIO_FREQ_ID As Integer = &H45
    Public Const MESG_NETWORK_KEY_ID As Integer = &H46
    Public Const MESG_RADIO_TX_POWER_ID As Integer = &H47
    Public Const MESG_RADIO_CW_MODE_ID As Integer = &H48
    Public Const MESG_SEARCH_WAVEFORM_ID As Integer = &H49
    Public Const MESG_SYSTEM_RESET_ID As Integer = &H4A
    Public Const MESG_OPEN_CHANNEL_ID As Integer = &H4B
    Public Const MESG_CLOSE_CHANNEL_ID As Integer = &H4C
    Public Const MESG_REQUEST_ID As Integer = &H4D
    Public Const MESG_BROADCAST_DATA_ID As Integer = &H4E
    Public Const MESG_ACKNOWLEDGED_DATA_ID As Integer = &H4F
    Public Const MESG_BURST_DATA_ID As Integer = &H50
    Public Const MESG_CHANNEL_ID_ID As Integer = &H51
    Public Const MESG_CHANNEL_STATUS_ID As Integer = &H52
    Public Const MESG_RADIO_CW_INIT_ID As Integer = &H53
    Public Const MESG_CAPABILITIES_ID As Integer = &H54
    Public Const MESG_NVM_DATA_ID As Integer = &H56
    Public Const MESG_NVM_CMD_ID As Integer = &H57
    Public Const MESG_NVM_STRING_ID As Integer = &H58
    Public Const MESG_ID_LIST_ADD_ID As Integer = &H59
    Public Const MESG_ID_LIST_CONFIG_ID As Integer = &H5A
    Public Const MESG_OPEN_RX_SCAN_ID As Integer = &H5B
    Public Const MESG_EXT_CHANNEL_RADIO_FREQ_ID As Integer = &H5C
    Public Const MESG_EXT_BROADCAST_DATA_ID As Integer = &H5D
    Public Const MESG_EXT_ACKNOWLEDGED_DATA_ID As Integer = &H5E
    Public Const MESG_EXT_BURST_DATA_ID As Integer = &H5F
    Public Const MESG_CHANNEL_RADIO_TX_POWER_ID As Integer = &H60
    Public Const MESG_GET_SERIAL_NUM_ID As Integer = &H61
    Public Const MESG_GET_TEMP_CAL_ID As Integer = &H62
    Public Const MESG_SET_LP_SEARCH_TIMEOUT_ID As Integer = &H63
    Public Const MESG_SET_TX_SEARCH_ON_NEXT_ID As Integer = &H64
    Public Const MESG_SERIAL_NUM_SET_CHANNEL_ID_ID As Integer = &H65
    Public Const MESG_RX_EXT_MESGS_ENABLE_ID As Integer = &H66
    Public Const MESG_RADIO_CONFIG_ALWAYS_ID As Integer = &H67
    Public Const MESG_ENABLE_LED_FLASH_ID As Integer = &H68
    Public Const MESG_AGC_CONFIG_ID As Integer = &H6A
    Public Const MESG_READ_SEGA_ID As Integer = &HA0
    Public Const MESG_SEGA_CMD_ID As Integer = &HA1
    Public Const MESG_SEGA_DATA_ID As Integer = &HA2
    Public Const MESG_SEGA_ERASE_ID As Integer = &HA3
    Public Const MESG_SEGA_WRITE_ID As Integer = &HA4
    Public Const MESG_SEGA_LOCK_ID As Integer = &HA6
    Public Const MESG_FUSECHECK_ID As Integer = &HA7
    Public Const MESG_UARTREG_ID As Integer = &HA8
    Public Const MESG_MAN_TEMP_ID As Integer = &HA9
    Public Const MESG_BIST_ID As Integer = &HAA
    Public Const MESG_SELFERASE_ID As Integer = &HAB
    Public Const MESG_SET_MFG_BITS_ID As Integer = &HAC
    Public Const MESG_UNLOCK_INTERFACE_ID As Integer = &HAD
    Public Const MESG_IO_STATE_ID As Integer = &HB0
    Public Const MESG_CFG_STATE_ID As Integer = &HB1
    Public Const MESG_RSSI_ID As Integer = &HC0
    Public Const MESG_RSSI_BROADCAST_DATA_ID As Integer = &HC1
    Public Const MESG_RSSI_ACKNOWLEDGED_DATA_ID As Integer = &HC2
    Public Const MESG_RSSI_BURST_DATA_ID As Integer = &HC3
    Public Const MESG_RSSI_SEARCH_THRESHOLD_ID As Integer = &HC4
    Public Const MESG_BTH_BROADCAST_DATA_ID As Integer = &HD0
    Public Const MESG_BTH_ACKNOWLEDGED_DATA_ID As Integer = &HD1
    Public Const MESG_BTH_BURST_DATA_ID As Integer = &HD2
    Public Const MESG_BTH_EXT_BROADCAST_DATA_ID As Integer = &HD3
    Public Const MESG_BTH_EXT_ACKNOWLEDGED_DATA_ID As Integer = &HD4
    Public Const MESG_BTH_EXT_BURST_DATA_ID As Integer = &HD5

    '*** Message Size
    Public Const MESG_INVALID_SIZE As Integer = 0
    ''' <summary>
    ''' Payload lengths that fit the data part of a frame. Added to MESG_FRAME_SIZE they give the
    ''' whole frame: MESG_CHANNEL_ID_SIZE of 5 gives a 9-byte frame. None exceeds MESG_MAX_DATA_SIZE
    ''' (17).
    ''' </summary>
    Public Const MESG_RESPONSE_EVENT_SIZE As Integer = 3
    Public Const MESG_CHANNEL_STATUS_SIZE As Integer = 2
    Public Const MESG_VERSION_SIZE As Integer = 9
    Public Const MESG_UNASSIGN_CHANNEL_SIZE As Integer = 1
    Public Const MESG_ASSIGN_CHANNEL_SIZE As Integer = 3
    Public Const MESG_CHANNEL_ID_SIZE As Integer = 5
    Public Const MESG_CHANNEL_MESG_PERIOD_SIZE As Integer = 3
    Public Const MESG_CHANNEL_SEARCH_TIMEOUT_SIZE As Integer = 2
    Public Const MESG_CHANNEL_RADIO_FREQ_SIZE As Integer = 2
    Public Const MESG_NETWORK_KEY_SIZE As Integer = 9
    Public Const MESG_RADIO_TX_POWER_SIZE As Integer = 2
    Public Const MESG_RADIO_CW_MODE_SIZE As Integer = 3
    Public Const MESG_RADIO_CW_INIT_SIZE As Integer = 1
    Public Const MESG_SEARCH_WAVEFORM_SIZE As Integer = 3
    Public Const MESG_SYSTEM_RESET_SIZE As Integer = 1
    Public Const MESG_OPEN_CHANNEL_SIZE As Integer = 1
    Public Const MESG_CLOSE_CHANNEL_SIZE As Integer = 1
    Public Const MESG_REQUEST_SIZE As Integer = 2
    Public Const MESG_CAPABILITIES_SIZE As Integer = 6
    ''' <summary>
    ''' Equals the one channel byte plus eight data bytes that DefaultChannelEventFunc copies into
    ''' each slot.
    ''' </summary>
    Public Const MESG_DATA_SIZE As Integer = 9
    Public Const MESG_NVM_DATA_SIZE As Integer = 10
    Public Const MESG_NVM_CMD_SIZE As Integer = 3
    Public Const MESG_NVM_STRING_SIZE As Integer = 9
    Public Const MESG_ID_LIST_ADD_SIZE As Integer = 6
    Public Const MESG_ID_LIST_CONFIG_SIZE As Integer = 3
    Public Const MESG_OPEN_RX_SCAN_SIZE As Integer = 1
    Public Const MESG_EXT_CHANNEL_RADIO_FREQ_SIZE As Integer = 3
    Public Const MESG_EXT_DATA_SIZE As Integer = 13
    Public Const MESG_RADIO_CONFIG_ALWAYS_SIZE As Integer = 2
    Public Const MESG_RX_EXT_MESGS_ENABLE_SIZE As Integer = 2
    Public Const MESG_SET_TX_SEARCH_ON_NEXT_SIZE As Integer = 2
    Public Const MESG_SET_LP_SEARCH_TIMEOUT_SIZE As Integer = 2
    Public Const MESG_SERIAL_NUM_SET_CHANNEL_ID_SIZE As Integer = 3
    Public Const MESG_ENABLE_LED_FLASH_SIZE As Integer = 2
    Public Const MESG_GET_SERIAL_NUM_SIZE As Integer = 4
    Public Const MESG_GET_TEMP_CAL_SIZE As Integer = 4
    Public Const MESG_AGC_CONFIG_SIZE As Integer = 2
    Public Const MESG_READ_SEGA_SIZE As Integer = 2
    Public Const MESG_SEGA_CMD_SIZE As Integer = 3
    Public Const MESG_SEGA_DATA_SIZE As Integer = 10
    ''' <summary>
    ''' A size of 0 means the frame is only header and checksum, 4 bytes in all.
    ''' </summary>
    Public Const MESG_SEGA_ERASE_SIZE As Integer = 0
    Public Const MESG_SEGA_WRITE_SIZE As Integer = 3
    Public Const MESG_SEGA_LOCKED_SIZE As Integer = 1
    Public Const MESG_SEGA_LOCK_SIZE As Integer = 0
    Public Const MESG_FUSECHECK_SIZE As Integer = 1
    Public Const MESG_UARTREG_SIZE As Integer = 2
    Public Const MESG_MAN_TEMP_SIZE As Integer = 2
    Public Const MESG_BIST_SIZE As Integer = 6
    Public Const MESG_SELFERASE_SIZE As Integer = 2
    Public Const MESG_SET_MFG_BITS_SIZE As Integer = 2
    Public Const MESG_UNLOCK_INTERFACE_SIZE As Integer = 1
    Public Const MESG_IO_STATE_SIZE As Integer = 2
    Public Const MESG_CFG_STATE_SIZE As Integer = 2
    Public Const MESG_RSSI_SIZE As Integer = 3
    ''' <summary>
    ''' Equals MESG_MAX_DATA_SIZE, so this is the largest payload declared here and fills a 21-byte
    ''' frame.
    ''' </summary>
    Public Const MESG_RSSI_DATA_SIZE As Integer = 17
    Public Const MESG_RSSI_SEARCH_THRESHOLD_SIZE As Integer = 2

    '******************************************************************************
    '* UDPATE FUNCTION DECLARATIONS
    '* - Enter new functions here.
    '******************************************************************************
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_GetDeviceUSBPID", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_GetDeviceUSBPID(ByVal pusPID As Integer) As Integer
    End Function
    ''' <summary>
    ''' Every import uses the Cdecl convention, so the caller clears the arguments from the stack.
    ''' ANT_DLL.dll is loaded on the first call to any of these, and a missing DLL shows up as an
    ''' exception at that call, not when the class is loaded.
    ''' </summary>
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_Init", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_Init(ByVal ucUSBDeviceNum As Byte, ByVal usBaudrate As Integer) As Integer
    End Function
    ''' <summary>
    ''' Takes no arguments and returns nothing, so its outcome cannot be checked from here.
    ''' </summary>
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_Close", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Sub ANT_Close()
    End Sub
    ''' <summary>
    ''' The ANTCallBack delegate handed to the driver here, and in ANT_AssignChannelEventFunction,
    ''' must stay referenced from managed code for as long as the driver can call it. Otherwise the
    ''' garbage collector may collect it while the driver still holds the pointer. Buffer addresses
    ''' are passed as IntPtr, which holds a native address in a 32-bit or a 64-bit process; the
    ''' buffer must stay pinned while the driver can write to it.
    ''' </summary>
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_AssignResponseFunction", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Sub ANT_AssignResponseFunction(ByVal pfResponse As ANTCallBack, ByVal pucResponseBuffer As IntPtr)
    End Sub
    ''' <summary>
    ''' Registers a handler and receive buffer for one channel only. The delegate and pinned-buffer
    ''' rules in the comment on ANT_AssignResponseFunction apply here for each channel registered.
    ''' </summary>
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_AssignChannelEventFunction", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Sub ANT_AssignChannelEventFunction(ByVal ucANTChannel As Byte, ByVal pfChannelEvent As ANTCallBack, ByVal pucRxBuffer As IntPtr)
    End Sub
    ''' <summary>
    ''' Like most imports below, returns an Integer status and takes the channel as a Byte, so
    ''' channel numbers above 255 cannot be passed.
    ''' </summary>
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_UnAssignChannel", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_UnAssignChannel(ByVal ucANTChannel As Byte) As Integer
    End Function
    ''' <summary>
    ''' ucChanType is built by ORing the PARAMETER_ flags declared above into a single byte.
    ''' </summary>
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_AssignChannel", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_AssignChannel(ByVal ucANTChannel As Byte, ByVal ucChanType As Byte, ByVal ucNetNumber As Byte) As Integer
    End Function
    ''' <summary>
    ''' ucDeviceType is a single byte, and ANT_ID_DEVICE_TYPE_PAIRING_FLAG is its top bit.
    ''' </summary>
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_SetChannelId", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_SetChannelId(ByVal ucANTChannel As Byte, ByVal usDeviceNumber As Integer, ByVal ucDeviceType As Byte, ByVal ucManufactureID As Byte) As Integer
    End Function
    ''' <summary>
    ''' usMesgPeriod is passed as an Integer; DEFAULT_CHANNEL_MESSAGE_PERIOD is a Double and must be
    ''' converted to fit.
    ''' </summary>
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_SetChannelPeriod", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_SetChannelPeriod(ByVal ucANTChannel As Byte, ByVal usMesgPeriod As Integer) As Integer
    End Function
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_SetChannelSearchTimeout", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_SetChannelSearchTimeout(ByVal ucANTChannel As Byte, ByVal ucSearchTimeout As Byte) As Integer
    End Function
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_SetChannelRFFreq", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_SetChannelRFFreq(ByVal ucANTChannel As Byte, ByVal ucRFFreq As Byte) As Integer
    End Function
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_SetNetworkKey", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_SetNetworkKey(ByVal ucNetNumber As Byte, ByVal pucKey As Integer) As Integer
    End Function
    ''' <summary>
    ''' Takes one of the four RADIO_TX_POWER_ levels, which all fit within RADIO_TX_POWER_MASK.
    ''' </summary>
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_SetTransmitPower", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_SetTransmitPower(ByVal ucTransmitPower As Byte) As Integer
    End Function
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_ResetSystem", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_ResetSystem() As Integer
    End Function
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_OpenChannel", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_OpenChannel(ByVal ucANTChannel As Byte) As Integer
    End Function
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_CloseChannel", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_CloseChannel(ByVal ucANTChannel As Byte) As Integer
    End Function
    ''' <summary>
    ''' ucMessageID takes one of the MESG_ IDs above, such as MESG_CHANNEL_STATUS_ID.
    ''' </summary>
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_RequestMessage", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_RequestMessage(ByVal ucANTChannel As Byte, ByVal ucMessageID As Byte) As Integer
    End Function
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_SendBroadcastData", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_SendBroadcastData(ByVal ucANTChannel As Byte, ByVal pucData As Integer) As Integer
    End Function
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_SendAcknowledgedData", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_SendAcknowledgedData(ByVal ucANTChannel As Byte, ByVal pucData As Integer) As Integer
    End Function
    ''' <summary>
    ''' ucANTChannelSeq is the combined channel and sequence byte described at SEQUENCE_NUMBER_MASK,
    ''' not a bare channel number.
    ''' </summary>
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_SendBurstTransferPacket", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_SendBurstTransferPacket(ByVal ucANTChannelSeq As Byte, ByVal pucData As Integer) As Integer
    End Function
    ''' <summary>
    ''' usNumDataPackets gives the number of packets to send in one burst.
    ''' </summary>
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_SendBurstTransfer", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_SendBurstTransfer(ByVal ucANTChannelSeq As Byte, ByVal pucData As Integer, ByVal usNumDataPackets As Integer) As Integer
    End Function
    <DllImport("ANT_DLL.dll", EntryPoint:="ANT_SetAGCConfig", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ANT_SetAGCConfig(ByVal ucANTChannel As Byte, ByVal ucAGCConfig As Byte) As Integer
    End Function

    '******************************************************************************
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The If has no body, so the disposing argument has no effect here; a derived class that
        ' overrides this must call it to set the flag.
        If Not Me.disposed Then
        End If
        ' Set whether or not the block above ran, so every later call finds disposed already True.
        Me.disposed = True
    End Sub

    ''' <summary>
    ''' The public entry point; it passes True for disposing, meaning the call came from user code.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this instance, since disposal has already
        ' been done.
        GC.SuppressFinalize(Me)
    End Sub

    '******************************************************************************
    Public Shared Function DefaultResponseFunc(ByVal ucANTChannel As Byte, ByVal ucResponseMsgID As Byte) As Integer

        ' Overwrites the last recorded pair on each call, so only the most recent response is
        ' kept; a caller polling these variables misses any response that arrives before its next
        ' read.
        gaLastResponseChannel = ucANTChannel
        gaLastResponseMsgID = ucResponseMsgID

        ' Returns 1 on every path, so the return value carries no result.
        Return 1

    End Function

    '******************************************************************************
    Public Shared Function DefaultChannelEventFunc(ByVal ucANTChannel As Byte, ByVal ucEvent As Byte) As Long
        ' Holds a slot index during the search, then a byte offset after a free slot is found; the
        ' loop condition depends on which meaning it has.
        Dim ucCurrent As Integer
        Dim ucCount As Integer

        ' Records every event, including ones not copied below, so gaLastEvent reflects the latest
        ' event of any kind.
        gaLastEventChannel = ucANTChannel
        gaLastEvent = ucEvent

        '***********************************************************************
        'process all of the copies to the common broadcast event array.
        If (ucEvent = EVENT_RX_BROADCAST) Or (ucEvent = EVENT_RX_BURST_PACKET) Then

            ' Both counters are reset on each call, so the search always starts at slot 0, and
            ' earlier slots are refilled as soon as they are marked &HFF again.
            ucCurrent = 0
            ucCount = 0

            '* find the next blank spot in the array
            Do
                ' A slot is free when its channel byte is &HFF. Slot 2, for example, is tested at
                ' index 2 * 18 = 36. If all 64 slots are taken, the loop ends with nothing copied
                ' and the event data is dropped.
                If (gaBroadcastEventData(ucCurrent * ANT_EVENT_BUFFER_SIZE) = &HFF) Then

                    '** copy what we have to this element.
                    ucCurrent = ucCurrent * ANT_EVENT_BUFFER_SIZE
                    ' Turns the slot index into a byte offset before writing; the copy then stores
                    ' the channel byte at that offset, replacing the &HFF marker so the slot reads
                    ' as taken.
                    gaBroadcastEventData(ucCurrent + ANT_EVENT_BUFFER_CHANNEL_OFFSET) = gaEventData(ANT_EVENT_BUFFER_CHANNEL_OFFSET)

                    ' Moves to ANT_EVENT_BUFFER_DATA_OFFSET within the slot; for slot 2 the eight
                    ' data bytes go to indices 37 to 44.
                    ucCurrent = ucCurrent + 1
                    ' Copies gaEventData(1) to gaEventData(8), a fixed eight bytes whatever the
                    ' event's length.
                    For ucCount = 0 To 7
                        ' Reading gaEventData(ucCount + 1) skips the channel byte at index 0,
                        ' which was copied separately above.
                        gaBroadcastEventData(ucCurrent + ucCount) = gaEventData(ucCount + 1)
                    Next

                    '** stop looking for an open spot.
                    ucCurrent = 64
                Else
                    '* Increment the current position
                    ucCurrent = ucCurrent + 1
                End If

                '** if we've hit the end of the array, stop looking for an open spot.
            Loop While (ucCurrent < 64)

            '***********************************************************************
            'built in ANT_DLL.dll channel tracking.
        ElseIf (ucEvent = EVENT_TRANSFER_TX_COMPLETED) Then

            ' Only sets the flag to 1 on a completed transfer; nothing in this handler sets it
            ' back to 0, so a caller must clear it before waiting on the next transfer.
            gaTxSuccess = 1

        End If
        '***********************************************************************

        Return 1
    End Function

    '******************************************************************************

End Class
