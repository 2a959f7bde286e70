' Drives a USB-serial oximeter through the FTD2XX driver. It enumerates attached devices, opens
' one by index with fixed line settings, and sends short command sequences to list, download,
' erase and configure stored recordings. Most device operations follow the same order:
' InitializeDevice (close, open, reset, purge, configure), write command bytes with short sleeps
' between them, poll the receive queue, then CloseDevice. The recordings array is filled by
' LoadRecordingList and indexed by record number; GetRecordingAt, RefreshRecording and the
' download routines read and update it as a shared cache, and RecordingsByStartTime maps start
' times back to those indexes. Downloads check each received packet against a sum reported by the
' device before keeping it, and report progress through the base class event.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports DalroLor
Imports Localization
Imports PatientSafety

Public Class OximeterDevice
    Inherits IOximeter

#Region "Fields"
    ''' <summary>
    ''' Maps a recording's StartTime to its index in the recordings array. GetRecordingAt fills it,
    ''' and GetRecordingByStartTime needs the key to be present, so recordings must be listed
    ''' through GetRecordingAt before they can be looked up by time.
    ''' </summary>
    Public RecordingsByStartTime As New Dictionary(Of DateTime, Integer)

    '----------------------------------------------------------------------
    'From FTD2XX.H - return status from functions
    Private Const FT_OK As Integer = 0
    Private Const FT_INVALID_HANDLE As Integer = 1
    Private Const FT_DEVICE_NOT_FOUND As Integer = 2
    Private Const FT_DEVICE_NOT_OPENED As Integer = 3
    Private Const FT_IO_ERROR As Integer = 4
    Private Const FT_INSUFFICIENT_RESOURCES As Integer = 5
    Private Const FT_INVALID_PARAMETER As Integer = 6
    Private Const FT_INVALID_BAUD_RATE As Integer = 7
    Private Const FT_DEVICE_NOT_OPENED_FOR_ERASE As Integer = 8
    Private Const FT_DEVICE_NOT_OPENED_FOR_WRITE As Integer = 9
    Private Const FT_FAILED_TO_WRITE_DEVICE As Integer = 10
    Private Const FT_EEPROM_READ_FAILED As Integer = 11
    Private Const FT_EEPROM_WRITE_FAILED As Integer = 12
    Private Const FT_EEPROM_ERASE_FAILED As Integer = 13
    Private Const FT_EEPROM_NOT_PRESENT As Integer = 14
    Private Const FT_EEPROM_NOT_PROGRAMMED As Integer = 15
    Private Const FT_INVALID_ARGS As Integer = 16
    Private Const FT_OTHER_ERROR As Integer = 17

    '----------------------------------------------------------------------
    'Flags used by the FT_OpenEx function
    Private Const FT_OPEN_BY_SERIAL_NUMBER As Integer = 1
    Private Const FT_OPEN_BY_DESCRIPTION As Integer = 2

    '----------------------------------------------------------------------
    'Flags included in function prototypes for device detection
    Private Const FT_LIST_NUMBER_ONLY As Integer = &H80000000
    Private Const FT_LIST_BY_INDEX As Integer = &H40000000
    Private Const FT_LIST_ALL As Integer = &H20000000

    '----------------------------------------------------------------------
    'Buffer sizes
    Private Const READ_BUFFER_SIZE As Integer = &H100000
    ''' <summary>
    ''' Each *_UPPER value is one less than its *_SIZE because a VB array declaration takes the
    ''' highest index. readBuffer and writeBuffer therefore hold exactly READ_BUFFER_SIZE and
    ''' WRITE_BUFFER_SIZE bytes.
    ''' </summary>
    Private Const READ_BUFFER_UPPER As Integer = &HFFFFF
    Private Const WRITE_BUFFER_SIZE As Integer = &H10000
    Private Const WRITE_BUFFER_UPPER As Integer = &HFFFF

    '----------------------------------------------------------------------
    'Baud rates
    Private Const FT_BAUD_300 As Integer = 300
    Private Const FT_BAUD_600 As Integer = 600
    Private Const FT_BAUD_1200 As Integer = 1200
    Private Const FT_BAUD_2400 As Integer = 2400
    Private Const FT_BAUD_4800 As Integer = 4800
    Private Const FT_BAUD_9600 As Integer = 9600
    Private Const FT_BAUD_14400 As Integer = 14400
    Private Const FT_BAUD_19200 As Integer = 19200
    Private Const FT_BAUD_38400 As Integer = 38400
    Private Const FT_BAUD_57600 As Integer = 57600
    Private Const FT_BAUD_115200 As Integer = 115200
    Private Const FT_BAUD_230400 As Integer = 230400
    Private Const FT_BAUD_460800 As Integer = 460800
    Private Const FT_BAUD_921600 As Integer = 921600

    '----------------------------------------------------------------------
    'Values used by the FT_SetDataCharacteristics function
    Private Const FT_BITS_7 As Integer = 7
    Private Const FT_BITS_8 As Integer = 8
    Private Const FT_STOP_BITS_1 As Integer = 0
    Private Const FT_STOP_BITS_2 As Integer = 2
    Private Const FT_PARITY_NONE As Integer = 0
    Private Const FT_PARITY_ODD As Integer = 1
    Private Const FT_PARITY_EVEN As Integer = 2
    Private Const FT_PARITY_MARK As Integer = 3
    Private Const FT_PARITY_SPACE As Integer = 4

    '----------------------------------------------------------------------
    'Values used by the FT_SetFlowControl function
    Private Const FT_FLOW_NONE As Integer = 0
    Private Const FT_FLOW_RTS_CTS As Integer = 256
    Private Const FT_FLOW_DTR_DSR As Integer = 512
    Private Const FT_FLOW_XON_XOFF As Integer = 1024

    '----------------------------------------------------------------------
    'Values used by the FT_GetModemStatus function.  Note that several 
    'of these values are bit masks.
    Private Const FT_MODEM_STATUS_CTS As Integer = 16
    Private Const FT_MODEM_STATUS_DSR As Integer = 32
    Private Const FT_MODEM_STATUS_RI As Integer = 64
    Private Const FT_MODEM_STATUS_DCD As Integer = 128

    '----------------------------------------------------------------------
    'Values used by the FT_Purge function
    Private Const FT_PURGE_RX As Integer = 1
    Private Const FT_PURGE_TX As Integer = 2

    '----------------------------------------------------------------------
    'Values used by the FT_Set_BitMode function
    Private Const FT_BITMODE_RESET As Integer = 0
    Private Const FT_BITMODE_ASYNC_BITBANG As Integer = 1
    Private Const FT_BITMODE_MPSSE As Integer = 2
    Private Const FT_BITMODE_SYNC_BITBANG As Integer = 4
    Private Const FT_BITMODE_MCU_HOST As Integer = 8
    Private Const FT_BITMODE_FAST_SERIAL As Integer = 16

    '----------------------------------------------------------------------
    'Values used by the FT_SetEventNotification function
    Private Const FT_EVENT_RXCHAR As Integer = 1
    Private Const FT_EVENT_MODEM_STATUS As Integer = 2

    '----------------------------------------------------------------------
    'Values used by WaitForSingleObject
    Private Const WAIT_ABANDONED As Integer = 128
    Private Const WAIT_OBJECT_0 As Integer = 0
    Private Const WAIT_TIMEOUT As Integer = 258
    Private Const INFINITE As Integer = -1

    '----------------------------------------------------------------------
    Private ftStatus As Integer
    ''' <summary>
    ''' Zero-based position in the driver's device list. Set by the indexed constructor, and used by
    ''' InitializeDevice on every reconnect.
    ''' </summary>
    Private deviceIndex As Integer
    Private serialNumberText As String
    Private descriptionText As String
    Private deviceModel As String
    ''' <summary>
    ''' Driver handle for the open device. Zero means closed: CloseDevice tests it and resets it to
    ''' zero after a successful FT_Close.
    ''' </summary>
    Private ftHandle As Integer
    Private spareText1 As String
    Private spareText2 As String
    Private baudRate As Integer
    Private wordLength As Byte
    Private stopBits As Byte
    Private parity As Byte
    Private flowControl As Integer
    Private xonChar As Byte
    Private xoffChar As Byte
    Private modemStatus As Integer
    Private rxQueueBytes As Integer
    Private txQueueBytes As Integer
    Private eventStatus As Integer
    Private eventCharEnabled As Boolean
    Private errorCharEnabled As Boolean
    Private eventChar As Byte
    Private errorChar As Byte
    ''' <summary>
    ''' Receive buffer for ReadRawString. It is reused on every read, so its contents are only
    ''' meaningful up to the byte count of the latest read.
    ''' </summary>
    Private readBuffer(READ_BUFFER_UPPER) As Byte
    Private writeBuffer(WRITE_BUFFER_UPPER) As Byte
    Private spareText3 As String
    Private latencyTimer As Byte
    Private spareValue As Integer
    Private spareBuffer() As Byte

    Public Event DownloadProgress As DownloadProgressHandler

    ''' <summary>
    ''' Cache of recordings indexed by device record number. Slot 0 is never filled, so
    ''' RecordingCount reports Length - 1. Nothing means the list must be fetched again from the
    ''' device.
    ''' </summary>
    Private recordings() As OximeterRecordingFile
    ''' <summary>
    ''' clockTime and syncTime are only ever set to DateTime.MinValue by ClearClockValues; no shown
    ''' path reads them from the device.
    ''' </summary>
    Private clockTime As Date
    ''' <summary>
    ''' Last value written through the Body setter. The getter returns this cached value without
    ''' asking the device.
    ''' </summary>
    Private bodyValue As UShort
    Private syncTime As Date
    Private spareTime As Date
#End Region

#Region "Connection functions"
    ''' <summary>
    ''' The String forms of these declarations are marshalled as ANSI text by Declare. The ByRef
    ''' Byte forms pass the address of the first array element, so a whole byte buffer reaches the
    ''' native call.
    ''' </summary>
    Private Declare Function FT_ListDevices Lib "FTD2XX.DLL" (ByRef lpdwNumDevs As Integer, ByVal pvArg1 As String, ByVal dwFlags As Integer) As Integer
    ''' <summary>
    ''' Same native entry point as FT_ListDevices, with the first argument passed by value so it can
    ''' carry a device index instead of receiving a count.
    ''' </summary>
    Private Declare Function FT_ListDevicesByIndex Lib "FTD2XX.DLL" Alias "FT_ListDevices" (ByVal iIndex As Integer, ByVal pvArg1 As String, ByVal dwFlags As Integer) As Integer
    Private Declare Function FT_GetDeviceInfo Lib "FTD2XX.DLL" (ByVal ftHandle As Integer, ByRef lpftDevice As Integer, ByRef lpdwID As Integer, ByVal pcSerialNumber As String, ByVal pcDescription As String, ByRef pvDummy As Byte) As Integer
    Private Declare Function FT_Open Lib "FTD2XX.DLL" (ByVal intDeviceNumber As Integer, ByRef lngHandle As Integer) As Integer
    Private Declare Function FT_OpenExAlt Lib "FTD2XX.DLL" Alias "FT_OpenEx" (ByVal pvArg1 As String, ByVal dwFlags As Integer, ByRef phFTHandle As Integer) As Integer
    Private Declare Function FT_OpenEx Lib "FTD2XX.DLL" (ByVal pvArg1 As String, ByVal dwFlags As Integer, ByRef phFTHandle As Integer) As Integer
    Private Declare Function FT_Close Lib "FTD2XX.DLL" (ByVal lngHandle As Integer) As Integer
    Private Declare Function FT_Read Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal strBuffer As String, ByVal lngBufferSize As Integer, ByRef lngBytesReturned As Integer) As Integer
    Private Declare Function FT_Write Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal strBuffer As String, ByVal lngBufferSize As Integer, ByRef lngBytesWritten As Integer) As Integer
    ''' <summary>
    ''' FT_Read is declared three times (string, first-byte-by-reference and byte array). Overload
    ''' resolution picks one by the type of the second argument.
    ''' </summary>
    Private Declare Function FT_Read Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByRef lpByteBuffer As Byte, ByVal lngBufferSize As Integer, ByRef lngBytesReturned As Integer) As Integer
    Private Declare Function FT_Read Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal lpByteBuffer() As Byte, ByVal lngBufferSize As Integer, ByRef lngBytesReturned As Integer) As Integer
    Private Declare Function FT_Write Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByRef lpByteBuffer As Byte, ByVal intBufferSize As Integer, ByRef lngBytesWritten As Integer) As Integer
    Private Declare Function FT_SetBaudRate Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal lngBaudRate As Integer) As Integer
    Private Declare Function FT_SetDivisor Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal intDivisor As Integer) As Integer
    Private Declare Function FT_SetDataCharacteristics Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal cDataBits As Byte, ByVal cStopBits As Byte, ByVal cParity As Byte) As Integer
    Private Declare Function FT_SetFlowControl Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal intFlowControl As Integer, ByVal cXon As Byte, ByVal cXoff As Byte) As Integer
    Private Declare Function FT_ResetDevice Lib "FTD2XX.DLL" (ByVal lngHandle As Integer) As Integer
    Private Declare Function FT_SetDtr Lib "FTD2XX.DLL" (ByVal lngHandle As Integer) As Integer
    Private Declare Function FT_ClrDtr Lib "FTD2XX.DLL" (ByVal lngHandle As Integer) As Integer
    Private Declare Function FT_SetRts Lib "FTD2XX.DLL" (ByVal lngHandle As Integer) As Integer
    Private Declare Function FT_ClrRts Lib "FTD2XX.DLL" (ByVal lngHandle As Integer) As Integer
    Private Declare Function FT_GetModemStatus Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByRef lngModemStatus As Integer) As Integer
    Private Declare Function FT_SetChars Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal intEventChar As Byte, ByVal intEventCharEnable As Byte, ByVal intErrorChar As Byte, ByVal intErrorCharEnable As Byte) As Integer
    Private Declare Function FT_Purge Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal lngMask As Integer) As Integer
    Private Declare Function FT_SetTimeouts Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal lngReadTimeout As Integer, ByVal lngWriteTimeout As Integer) As Integer
    Private Declare Function FT_GetQueueStatus Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByRef intAmountInRxQueue As Integer) As Integer
    Private Declare Function FT_GetLatencyTimer Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByRef ucTimer As Byte) As Integer
    Private Declare Function FT_SetLatencyTimer Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal ucTimer As Byte) As Integer
    Private Declare Function FT_GetBitMode Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByRef ucMode As Byte) As Integer
    Private Declare Function FT_SetBitMode Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal ucMask As Byte, ByVal ucMode As Byte) As Integer
    Private Declare Function FT_SetUSBParameters Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal lngInTransferSize As Integer, ByVal lngOutTransferSize As Integer) As Integer
    Private Declare Function FT_SetBreakOn Lib "FTD2XX.DLL" (ByVal lngHandle As Integer) As Integer
    Private Declare Function FT_SetBreakOff Lib "FTD2XX.DLL" (ByVal lngHandle As Integer) As Integer
    Private Declare Function FT_GetStatus Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByRef lngAmountInRxQueue As Integer, ByRef lngAmountInTxQueue As Integer, ByRef lngEventStatus As Integer) As Integer
    Private Declare Function FT_SetEventNotification Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal lngEventMask As Integer, ByVal lngEventHandle As Integer) As Integer
    ''' <summary>
    ''' Blocking sleep in milliseconds. Every inter-byte delay in the command sequences below goes
    ''' through it, so the calling thread stalls for the whole exchange.
    ''' </summary>
    Public Declare Function Sleep Lib "kernel32.dll" (ByVal dwMilliseconds As Integer) As Integer

    ''' <summary>
    ''' Win32 event used with FT_SetEventNotification, so that arriving bytes wake the download
    ''' loops instead of being polled blindly.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function CreateEvent(ByVal lpEventAttributes As IntPtr, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As String) As IntPtr
    End Function
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function WaitForSingleObject(ByVal hHandle As IntPtr, ByVal dwMilliseconds As Integer) As Integer
    End Function
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function ResetEvent(ByVal hEvent As IntPtr) As Boolean
    End Function
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Builds a throwaway instance only to reach the instance method LoadOximeters. The returned
    ''' devices are new instances created by EnumerateDevices.
    ''' </summary>
    Public Shared Function FindOximeters() As List(Of IOximeter)
        Return (New OximeterDevice).LoadOximeters
    End Function
#End Region

    ''' <summary>
    ''' Copies the ArrayList from EnumerateDevices into a typed list. Each element is an
    ''' OximeterDevice already bound to its driver index.
    ''' </summary>
    Public Overrides Function LoadOximeters() As List(Of IOximeter)
        Dim oximeters As New List(Of IOximeter)
        For Each device As OximeterDevice In EnumerateDevices()
            oximeters.Add(device)
        Next
        Return oximeters
    End Function

    ''' <summary>
    ''' Delegates to EraseStorage, which also drops the cached recording list.
    ''' </summary>
    Public Overrides Function Clear() As Boolean
        Return EraseStorage()
    End Function

    ''' <summary>
    ''' Asks the driver for the serial number of the device at index without opening it. The fixed
    ''' 16-character buffer is filled in place by the native call.
    ''' </summary>
    Private Function LoadSerialNumber(ByVal index As Integer) As Boolean
        Dim result As Boolean
        Dim buffer As String = Space(16)

        ftStatus = FT_ListDevicesByIndex(index, buffer, FT_LIST_BY_INDEX Or FT_OPEN_BY_SERIAL_NUMBER)
        If ftStatus = FT_OK Then
            ' Keeps only the text before the first StringTable.GetString4() marker in the returned
            ' buffer.
            serialNumberText = Left(buffer, InStr(1, buffer, StringTable.GetString4()) - 1)
            result = True
        End If

        Return result
    End Function

    Private Function LoadDescription(ByVal index As Integer) As Boolean
        Dim result As Boolean
        ' FT_MODEM_STATUS_RI is used here as the number 64, the size of the description buffer.
        Dim buffer As String = Space(FT_MODEM_STATUS_RI)

        ftStatus = FT_ListDevicesByIndex(index, buffer, FT_LIST_BY_INDEX Or FT_OPEN_BY_DESCRIPTION)
        If ftStatus = FT_OK Then
            descriptionText = Left(buffer, InStr(1, buffer, StringTable.GetString4()) - 1)
            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Opens by driver list position and stores the handle in ftHandle. The other wrappers act on
    ''' whichever device this handle refers to.
    ''' </summary>
    Private Function OpenByIndex(ByVal index As Integer) As Boolean
        ftStatus = FT_Open(index, ftHandle)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function OpenBySerialNumber(ByVal serialNumber As String) As Boolean
        ftStatus = FT_OpenEx(serialNumber, FT_OPEN_BY_SERIAL_NUMBER, ftHandle)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function OpenByDescription(ByVal deviceDescription As String) As Boolean
        ftStatus = FT_OpenEx(deviceDescription, FT_OPEN_BY_DESCRIPTION, ftHandle)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns True when there was nothing to close or the close succeeded. If FT_Close fails,
    ''' ftHandle keeps its value so a later call can try again.
    ''' </summary>
    Public Overrides Function CloseDevice() As Boolean
        Dim result As Boolean

        If ftHandle <> 0 Then
            ftStatus = FT_Close(ftHandle)
            If ftStatus <> FT_OK Then
                Return result
            End If
            ftHandle = 0
        End If

        result = True
        Return result
    End Function

    ''' <summary>
    ''' Refreshing only clears the cached clock values; it does not contact the device.
    ''' </summary>
    Public Overrides Sub Refresh()
        ResetClock()
    End Sub

    Public Sub ResetClock()
        ClearClockValues()
    End Sub

    Private Function ResetDevice() As Boolean
        ftStatus = FT_ResetDevice(ftHandle)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' PurgeReceive and PurgeTransmit are both called during InitializeDevice, so stale bytes from
    ''' a previous exchange are discarded before a new command.
    ''' </summary>
    Private Function PurgeReceive() As Boolean
        ftStatus = FT_Purge(ftHandle, FT_PURGE_RX)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function PurgeTransmit() As Boolean
        ftStatus = FT_Purge(ftHandle, FT_PURGE_TX)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function ApplyDataCharacteristics() As Boolean
        ftStatus = FT_SetDataCharacteristics(ftHandle, wordLength, stopBits, parity)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

#Region "Properties"
    Public Function GetWordLength() As Byte
        Return wordLength
    End Function

    Public Sub SetWordLength(ByVal value As Byte)
        wordLength = value
    End Sub

    Public Function GetStopBits() As Byte
        Return stopBits
    End Function

    Public Sub SetStopBits(ByVal value As Byte)
        stopBits = value
    End Sub

    Public Function GetParity() As Byte
        Return parity
    End Function

    Public Sub SetParity(ByVal value As Byte)
        parity = value
    End Sub

    Public Function GetFlowControlMode() As Integer
        Return flowControl
    End Function

    Public Sub SetFlowControlMode(ByVal value As Integer)
        flowControl = value
    End Sub

    Public Function GetXonChar() As Byte
        Return xonChar
    End Function

    Public Sub SetXonChar(ByVal value As Byte)
        xonChar = value
    End Sub

    Public Function GetXoffChar() As Byte
        Return xoffChar
    End Function

    Public Sub SetXoffChar(ByVal value As Byte)
        xoffChar = value
    End Sub

    Public Function GetBaudRate() As Integer
        Return baudRate
    End Function

    Public Sub SetBaudRateValue(ByVal value As Integer)
        baudRate = value
    End Sub
#End Region

    Private Function ApplyBaudRate() As Boolean
        ' Passes the FT_BAUD_115200 constant directly, so the baudRate field set by
        ' SetBaudRateValue does not change the rate applied here.
        ftStatus = FT_SetBaudRate(ftHandle, FT_BAUD_115200)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function ApplyDivisor(ByVal divisor As Integer) As Boolean
        ftStatus = FT_SetDivisor(ftHandle, divisor)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function ApplyFlowControl() As Boolean
        ftStatus = FT_SetFlowControl(ftHandle, flowControl, xonChar, xoffChar)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function ReadModemStatus() As Boolean
        ftStatus = FT_GetModemStatus(ftHandle, modemStatus)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function ReadQueueStatus() As Boolean
        ftStatus = FT_GetQueueStatus(ftHandle, rxQueueBytes)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Converts the two Boolean flags into the 1/0 bytes the native call takes.
    ''' </summary>
    Private Function ApplyChars() As Boolean
        Dim result As Boolean
        Dim eventCharEnable As Byte
        If eventCharEnabled Then
            eventCharEnable = 1
        Else
            eventCharEnable = 0
        End If

        Dim errorCharEnable As Byte
        If errorCharEnabled Then
            errorCharEnable = 1
        Else
            errorCharEnable = 0
        End If

        ftStatus = FT_SetChars(ftHandle, eventChar, eventCharEnable, errorChar, errorCharEnable)

        If ftStatus = FT_OK Then
            result = True
        End If

        Return result
    End Function

    Private Function ApplyTimeouts(ByVal readTimeout As Integer, ByVal writeTimeout As Integer) As Boolean
        ftStatus = FT_SetTimeouts(ftHandle, readTimeout, writeTimeout)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function SetRtsLine() As Boolean
        ftStatus = FT_SetRts(ftHandle)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function ClearRtsLine() As Boolean
        ftStatus = FT_ClrRts(ftHandle)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function SetDtrLine() As Boolean
        ftStatus = FT_SetDtr(ftHandle)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function ClearDtrLine() As Boolean
        ftStatus = FT_ClrDtr(ftHandle)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Public Function WriteString(ByVal text As String) As Boolean
        Dim result As Boolean
        Dim bytesWritten As Integer
        Dim length As Integer = Len(text)

        ' Uses the String overload of FT_Write. Each character is sent as one byte, which is why
        ' command bytes are built with Chr(value). The byte count comes from Len(text).
        ftStatus = FT_Write(ftHandle, text, length, bytesWritten)

        If ftStatus = FT_OK Then
            result = True
        End If

        Return result
    End Function

    Private Function WriteBytes(ByVal count As Integer) As Boolean
        Dim result As Boolean
        Dim bytesWritten As Integer

        ' Passing writeBuffer(0) by reference hands the native call the start of the whole buffer,
        ' and count bytes are sent from it.
        ftStatus = FT_Write(ftHandle, writeBuffer(0), count, bytesWritten)

        If ftStatus = FT_OK Then
            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads exactly the number of bytes the driver reports as queued. It returns False without
    ''' reading when the queue is empty or the status call fails; text is then left at
    ''' StringTable.GetString1().
    ''' </summary>
    Public Function ReadString(ByRef text As String) As Boolean
        text = StringTable.GetString1()
        Dim result As Boolean
        Dim bytesRead As Integer

        If ReadQueueStatus() AndAlso rxQueueBytes <> 0 Then
            ' One extra character of room so the buffer is never smaller than the byte count
            ' handed to FT_Read.
            Dim buffer As String = Space(rxQueueBytes + 1)
            ftStatus = FT_Read(ftHandle, buffer, rxQueueBytes, bytesRead)

            If ftStatus = FT_OK Then
                text = Left(buffer, rxQueueBytes)
                result = True
            End If
        End If

        Return result
    End Function

    Private Function ReadRawString(ByRef text As String) As Boolean
        Dim result As Boolean
        Dim bytesRead As Integer

        If ReadQueueStatus() AndAlso rxQueueBytes <> 0 Then
            ' Unlike ReadString, this reads into the shared byte buffer and converts only
            ' bytesRead bytes. text is left unchanged when nothing is queued or the read fails.
            ftStatus = FT_Read(ftHandle, readBuffer, rxQueueBytes, bytesRead)
            If ftStatus = FT_OK Then
                text = ReportUtilities.BytesToString(readBuffer, bytesRead)
                result = True
            End If
        End If

        Return result
    End Function

    Private Function ReadLatencyTimer() As Boolean
        ftStatus = FT_GetLatencyTimer(ftHandle, latencyTimer)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function ApplyLatencyTimer() As Boolean
        ftStatus = FT_SetLatencyTimer(ftHandle, latencyTimer)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function ReadBitMode(ByVal mode As Byte) As Boolean
        ftStatus = FT_GetBitMode(ftHandle, mode)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function ApplyBitMode(ByVal mask As Byte, ByVal mode As Byte) As Boolean
        ftStatus = FT_SetBitMode(ftHandle, mask, mode)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function ApplyUsbParameters(ByVal inTransferSize As Integer, ByVal outTransferSize As Integer) As Boolean
        ftStatus = FT_SetUSBParameters(ftHandle, inTransferSize, outTransferSize)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function BreakOn() As Boolean
        ftStatus = FT_SetBreakOn(ftHandle)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    Private Function BreakOff() As Boolean
        ftStatus = FT_SetBreakOff(ftHandle)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Refreshes receive-queue, transmit-queue and event-status counts in one call. The download
    ''' loops call FT_GetStatus directly with local variables instead.
    ''' </summary>
    Private Function ReadStatus() As Boolean
        ftStatus = FT_GetStatus(ftHandle, rxQueueBytes, txQueueBytes, eventStatus)
        Dim result As Boolean
        If ftStatus = FT_OK Then
            result = True
        End If
        Return result
    End Function

    '-----------------------------------------------------------
    ' Connects and then initialises the device with selected
    ' options
    '-----------------------------------------------------------
    Public Function InitializeDevice() As Boolean
        ' Any open handle is closed first, so every call starts from a fresh open of deviceIndex.
        CloseDevice()
        Dim result As Boolean

        ' AndAlso stops at the first failing step, so later settings are not applied after an
        ' error. The purges use And so both transmit and receive are cleared even if one fails.
        ' The handle from OpenByIndex stays in ftHandle when a later step fails.
        If OpenByIndex(deviceIndex) AndAlso ResetDevice() AndAlso (PurgeTransmit() And PurgeReceive()) AndAlso ApplyBaudRate() AndAlso ApplyDataCharacteristics() AndAlso ApplyFlowControl() AndAlso SetRtsLine() AndAlso SetDtrLine() Then
            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Downloads one recording's primary data and, when the device announces it, its secondary
    ''' data. Each pass connects, sends the download command with the record number, reads a header,
    ''' then receives checksummed packets until the announced length arrives. A pass that ends short
    ''' sets retry, giving at most three passes. Results are written into recordings(index) after
    ''' each completed pass.
    ''' </summary>
    Private Sub DownloadRecording(ByVal index As Integer)
        Dim expectedLength As Integer
        Dim retryCount As Integer
        Dim eventHandle As Long
        Dim txBytes As Integer
        Dim eventBits As Integer
        Dim received As String
        Dim chunk As String
        Dim attempts As Integer
        Dim byteValue As Integer
        Dim lowByte As Integer
        Dim retry As Boolean

        Do
            retry = False

            'Get command parameter values.
            byteValue = index And &HFF00
            ' Splits the record number into two bytes for the command. For example, index 300
            ' (&H012C) gives a high byte of 1 and a low byte of 44.
            byteValue = CInt(byteValue / 256)
            lowByte = index And &HFF
            attempts = 0

            'Connect with the device
            Do
                ' Up to four connection attempts. attempts ends at 4 only when every attempt
                ' failed, which the following test uses to skip the exchange.
                If InitializeDevice() Then
                    Exit Do
                End If
                attempts += 1
            Loop While attempts <= 3

            If attempts <= 3 Then
                ' Command sequence: a start byte, the high and low record-number bytes, then two
                ' more fixed bytes. FT_FAILED_TO_WRITE_DEVICE is used as a 10 ms pause between
                ' bytes, and a final 100 ms pause gives the device time to answer.
                WriteString(StringTable.GetString9())
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
                WriteString(Chr(byteValue))
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
                WriteString(Chr(lowByte))
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
                WriteString(StringTable.GetString4())
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
                WriteString(StringTable.GetString10())
                Sleep(100)

                attempts = 0
                received = StringTable.GetString1()
                ' Collects header bytes over up to four reads until at least seven characters have
                ' arrived.
                Do While attempts <= 3
                    chunk = StringTable.GetString1()
                    If ReadRawString(chunk) Then
                        received &= chunk

                        If Len(received) >= 7 Then
                            ' A reply whose first two characters differ from
                            ' StringTable.GetString11() leaves this loop to be validated as a
                            ' primary header below. A matching reply is treated as a secondary
                            ' header instead: its first character is dropped and parsing jumps
                            ' straight to ParseSecondaryHeader.
                            If Left(received, 2) <> StringTable.GetString11() Then
                                Exit Do
                            End If
                            received = Mid(received, 2)
                            chunk = received
                            GoTo ParseSecondaryHeader
                        End If
                    End If
                    attempts += 1
                Loop

                ' A primary header must be exactly seven characters long and start with the same
                ' byte as the command. Anything else skips the transfer and closes the device for
                ' this pass.
                If Not (Len(received) = 7 And Left(received, 1) = StringTable.GetString9()) Then
                    GoTo SkipToEnd
                End If

                Dim rxBytes As Integer
                Dim packet As String
                Dim checksumText As String
                Dim checkPacket As Boolean
                ' Header layout: the third character is the mains frequency byte, and characters
                ' four to seven hold the data length, most significant first.
                Dim frequency As Byte = CByte(Asc(Mid(received, 3, 1)))
                byteValue = Asc(Mid(received, 4, 1))
                ' Big-endian length assembly. For example, bytes 0, 1, 0, 0 give 1 * 2^16 = 65536
                ' bytes expected.
                expectedLength = CInt(byteValue * 2 ^ 24)
                byteValue = Asc(Mid(received, 5, 1))
                expectedLength = CInt(expectedLength + byteValue * 2 ^ 16)
                byteValue = Asc(Mid(received, 6, 1))
                expectedLength = CInt(expectedLength + byteValue * 2 ^ 8)
                byteValue = Asc(Mid(received, 7, 1))
                expectedLength = expectedLength + byteValue

                ' Acknowledges the header, which starts the data transfer. The same
                ' StringTable.GetString12() byte later acknowledges each good packet.
                WriteString(StringTable.GetString12())
                Sleep(50)
                attempts = 0
                received = StringTable.GetString1()

                ' Auto-reset event (bManualReset 0) created already signalled (bInitialState
                ' non-zero). The first wait therefore returns at once, and later waits are
                ' released by the driver when characters arrive.
                eventHandle = CreateEvent(IntPtr.Zero, 0, -1, StringTable.GetString1()).ToInt64()
                packet = StringTable.GetString1()
                Dim eventMask As Long = FT_EVENT_RXCHAR
                ' Registers the event with the driver for received-character notifications on the
                ' open handle.
                FT_SetEventNotification(ftHandle, CInt(eventMask), CInt(eventHandle))

                Dim waitStart As DateTime
                Do
                    chunk = StringTable.GetString1()
                    ' Waits at most one second for data, so an iteration with no incoming bytes
                    ' costs about a second before it is counted.
                    WaitForSingleObject(New IntPtr(eventHandle), 1000)
                    rxBytes = 0
                    FT_GetStatus(ftHandle, rxBytes, txBytes, eventBits)
                    MyBase.OnDownloadStatusChanged(New OximeterDownloadStatusEventArgs(index, received.Length, received.Length, expectedLength))

                    ' checkPacket marks a quiet or failed read. A packet is only verified once a
                    ' wait passes without new bytes, which is how the end of a device packet is
                    ' detected.
                    checkPacket = False
                    If rxBytes > 0 Then
                        If ReadRawString(chunk) Then
                            If chunk.Length > 0 Then
                                ' A read consisting of the single StringTable.GetString13()
                                ' character ends the transfer early.
                                If chunk = StringTable.GetString13() And chunk.Length = 1 Then
                                    Exit Do
                                End If
                                'Got data.
                                attempts = 0
                                ' Data read while the device is still sending accumulates in
                                ' packet; it joins received only after the checksum matches.
                                packet &= chunk
                            Else
                                attempts += 1
                            End If
                        Else
                            checkPacket = True
                        End If
                    Else
                        checkPacket = True
                    End If

                    If checkPacket Then
                        If packet.Length > 0 Then
                            ' Both sums are compared as text. If ReadDataCheck fails it returns
                            ' -1, which never matches a non-negative local sum, so the packet is
                            ' rejected and a resend is requested.
                            Dim deviceCheck As String = CStr(ReadDataCheck())
                            checksumText = CStr(ComputeDataCheck(packet))
                            If deviceCheck = checksumText Then
                                received &= packet
                                packet = StringTable.GetString1()
                                ' When the verified total reaches the announced length, the loop
                                ' exits without sending another acknowledgement.
                                If Len(received) = expectedLength Then
                                    Exit Do
                                End If
                                WriteString(StringTable.GetString12())
                                attempts = 0
                            Else
                                'Checksum incorrect. retransmit data
                                packet = StringTable.GetString1()
                                ' Sends the resend request and counts it as a failure. Eleven
                                ' consecutive failures (attempts > FT_FAILED_TO_WRITE_DEVICE,
                                ' which is 10) end the loop.
                                WriteString(StringTable.GetString14())
                                attempts += 1
                            End If
                        Else
                            'No reply.
                            attempts += 1
                        End If
                    End If

                    ' Clears any leftover signal so the next wait blocks until new data arrives.
                    ResetEvent(New IntPtr(eventHandle))
                Loop Until attempts > FT_FAILED_TO_WRITE_DEVICE Or Len(received) = expectedLength

                ' Re-arms the event before waiting for a possible secondary header after the
                ' primary data.
                ResetEvent(New IntPtr(eventHandle))
                FT_SetEventNotification(ftHandle, CInt(eventMask), CInt(eventHandle))

                ' Polls every 20 ms for up to about 20 seconds for any trailing reply from the
                ' device.
                waitStart = Now
                Do
                    MyBase.OnDownloadStatusChanged(New OximeterDownloadStatusEventArgs(index, received.Length, received.Length, expectedLength))
                    rxBytes = 0
                    FT_GetStatus(ftHandle, rxBytes, txBytes, eventBits)
                    Sleep(20)
                Loop Until rxBytes > 0 Or DateDiff(DateInterval.Second, waitStart, Now) > 20

                ' Only two replies change the flow here: a lone terminator jumps past the
                ' ResetEvent call, and a six-character chunk starting with
                ' StringTable.GetString15() is parsed as a secondary header. Anything else falls
                ' through to ResetEventHandle.
                checkPacket = False
                If rxBytes > 0 Then
                    If ReadRawString(chunk) Then
                        If chunk.Length > 0 Then
                            If chunk = StringTable.GetString13() And chunk.Length = 1 Then
                                GoTo CloseEvent
                            End If
                            If Len(chunk) = 6 And Left(chunk, 1) = StringTable.GetString15() Then
                                GoTo ParseSecondaryHeader
                            End If
                        Else
                            attempts += 1
                        End If
                    Else
                        checkPacket = True
                    End If
                Else
                    checkPacket = True
                End If
                GoTo ResetEventHandle

ParseSecondaryHeader:
                ' Secondary header layout: the second character is the frequency byte, and
                ' characters three to six hold the length, most significant first.
                frequency = CByte(Asc(Mid(chunk, 2, 1)))
                byteValue = Asc(Mid(chunk, 3, 1))
                Dim secondaryLength As Integer = CInt(byteValue * 2 ^ 24)
                byteValue = Asc(Mid(chunk, 4, 1))
                secondaryLength = CInt(secondaryLength + byteValue * 2 ^ 16)
                byteValue = Asc(Mid(chunk, 5, 1))
                secondaryLength = CInt(secondaryLength + byteValue * 2 ^ 8)
                byteValue = Asc(Mid(chunk, 6, 1))
                secondaryLength = secondaryLength + byteValue
                ' Runs the secondary transfer on the same open handle. It fills the secondary
                ' fields of the cached recording object in place.
                DownloadSecondaryData(recordings(index), frequency, secondaryLength)

ResetEventHandle:
                ResetEvent(New IntPtr(eventHandle))

CloseEvent:
                CloseHandle(New IntPtr(eventHandle))

                ' A received length shorter than announced requests another full pass. retryCount
                ' limits this to three passes in total.
                If expectedLength >= Len(received) AndAlso expectedLength > Len(received) Then
                    retry = True
                    retryCount += 1
                End If

                ' Stores the announced length, not the received length. RefreshRecording later
                ' copies SampleCount into DataLength.
                recordings(index).SampleCount = expectedLength
                recordings(index).RawData = received
                recordings(index).MainsFrequency = frequency
            End If

SkipToEnd:
            CloseDevice()
        Loop While retry AndAlso retryCount < 3

        ' Reflects only the last pass: False when even the final attempt ended short of the
        ' announced length.
        recordings(index).DataSuccessfullyDownloaded = Not retry
    End Sub

    ''' <summary>
    ''' Pumps window messages until the wall-clock second has changed the given number of times.
    ''' </summary>
    Public Sub WaitSeconds(ByVal seconds As Long)
        ' DateDiff by seconds counts clock-second boundaries, so WaitSeconds(1) started at
        ' hh:mm:00.9 can return about 0.1 s later.
        Dim startTime As Date = Now
        Do
            ReportUtilities.RunMessageLoop()
        Loop While DateDiff(DateInterval.Second, startTime, Now) < seconds
    End Sub

    ''' <summary>
    ''' Receives the secondary data block announced by a secondary header. It uses the same
    ''' verify-on-quiet packet loop as DownloadRecording, but acknowledges every good packet and
    ''' stops at the given length or after eleven consecutive failures. It returns the same
    ''' recording object it was given, after setting its secondary fields.
    ''' </summary>
    Private Function DownloadSecondaryData(ByVal recording As OximeterRecordingFile, ByVal frequency As Byte, ByVal length As Long) As OximeterRecordingFile
        ' Acknowledges the secondary header so the device starts sending; only a 5 ms pause
        ' follows, shorter than the primary header's 50 ms.
        WriteString(StringTable.GetString12())
        Sleep(5)

        Dim data As String
        Dim chunk As String
        Dim packet As String
        Dim checksumText As String
        Dim rxBytes As Integer
        Dim txBytes As Integer
        Dim eventHandle As Long
        Dim eventBits As Integer
        Dim checkPacket As Boolean
        Dim shortfallCount As Integer
        Dim attempts As Integer = 0

        data = StringTable.GetString1()
        ' Separate auto-reset event for this transfer, created signalled so the first wait returns
        ' immediately. It is closed at the end of this method.
        eventHandle = CreateEvent(IntPtr.Zero, 0, -1, StringTable.GetString1()).ToInt64()
        packet = StringTable.GetString1()
        Dim eventMask As Long = FT_EVENT_RXCHAR
        FT_SetEventNotification(ftHandle, CInt(eventMask), CInt(eventHandle))

        ' Each iteration waits up to one second; a lone StringTable.GetString13() read ends the
        ' loop early.
        Do
            chunk = StringTable.GetString1()
            WaitForSingleObject(New IntPtr(eventHandle), 1000)
            rxBytes = 0
            FT_GetStatus(ftHandle, rxBytes, txBytes, eventBits)

            checkPacket = False
            If rxBytes > 0 Then
                If ReadRawString(chunk) Then
                    If chunk.Length > 0 Then
                        If chunk = StringTable.GetString13() And chunk.Length = 1 Then
                            Exit Do
                        End If
                        'Got data.
                        attempts = 0
                        packet &= chunk
                    Else
                        attempts += 1
                    End If
                Else
                    checkPacket = True
                End If
            Else
                checkPacket = True
            End If

            If checkPacket Then
                If packet.Length > 0 Then
                    Dim deviceCheck As String = CStr(ReadDataCheck())
                    checksumText = CStr(ComputeDataCheck(packet))
                    ' Only verified packets are appended to data. A mismatch discards the packet
                    ' and sends StringTable.GetString14() to request a resend.
                    If deviceCheck = checksumText Then
                        data &= packet
                        packet = StringTable.GetString1()
                        WriteString(StringTable.GetString12())
                        attempts = 0
                    Else
                        'Checksum incorrect. retransmit data
                        packet = StringTable.GetString1()
                        WriteString(StringTable.GetString14())
                        attempts += 1
                    End If
                Else
                    'No reply.
                    attempts += 1
                End If
            End If

            ResetEvent(New IntPtr(eventHandle))
        Loop Until attempts > FT_FAILED_TO_WRITE_DEVICE Or Len(data) = length

        CloseHandle(New IntPtr(eventHandle))

        If length >= Len(data) AndAlso length > Len(data) Then
            shortfallCount += 1
        End If

        ' The announced length is stored in PaddingLength even when fewer bytes arrived.
        recording.PaddingLength = length
        recording.SecondaryRawData = data
        recording.SecondaryMainsFrequency = frequency

        Return recording
    End Function

    ''' <summary>
    ''' Asks the device for the sum of the packet just sent. It sends the acknowledgement byte,
    ''' waits 50 ms, and decodes whatever is queued as a big-endian number; -1 means nothing could
    ''' be read.
    ''' </summary>
    Private Function ReadDataCheck() As Long
        Dim response As String = StringTable.GetString1()
        Dim result As Long = -1

        WriteString(StringTable.GetString12())
        Sleep(50)

        If ReadRawString(response) Then
            result = ParseDataLength(response)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads the characters as an unsigned big-endian number. For example, characters with codes 1
    ''' and 2 give 1 * 256 + 2 = 258.
    ''' </summary>
    Private Function ParseDataLength(ByVal text As String) As Long
        Dim result As Long = 0

        For position As Integer = text.Length To 1 Step -1
            ' Walks from the last character backwards, so the exponent (text.Length - position)
            ' starts at 0 for the least significant byte.
            result = CLng(result + Asc(Mid(text, position, 1)) * 256 ^ (text.Length - position))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Simple additive check: the sum of all character codes, with no wrap. For example, "AB" gives
    ''' 65 + 66 = 131.
    ''' </summary>
    Private Function ComputeDataCheck(ByVal text As String) As Long
        Dim result As Long = 0

        For position As Integer = 1 To text.Length
            result = result + Asc(Mid(text, position, 1))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Simpler download path: the command ends with StringTable.GetString16() instead of
    ''' StringTable.GetString10(). Data is read through ReadString and appended without checksums,
    ''' and on every empty read StringTable.GetString12() is sent again to prompt the device. retry
    ''' is never set here, so the outer loop runs once.
    ''' </summary>
    Private Sub DownloadRecordingSimple(ByVal index As Integer)
        Dim received As String
        Dim chunk As String
        Dim attempts As Integer
        Dim byteValue As Byte
        Dim lowByte As Byte
        Dim expectedLength As Integer
        Dim retryCount As Integer
        Dim retry As Boolean

        Do
            retry = False
            ' The high byte is worked out through CByte before dividing, so only indexes below 256
            ' give a zero high byte here.
            byteValue = CByte(index And &HFF00)
            byteValue = CByte(byteValue / 256)
            lowByte = CByte(index And &HFF)
            recordings(index).RawData = StringTable.GetString1()
            attempts = 0

            'Connect with the device
            Do
                If InitializeDevice() Then
                    Exit Do
                End If
                attempts += 1
            Loop While attempts <= 3

            If attempts <= 3 Then
                WriteString(StringTable.GetString9())
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
                WriteString(Chr(byteValue))
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
                WriteString(Chr(lowByte))
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
                WriteString(StringTable.GetString4())
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
                ' Same connect and command sequence as DownloadRecording apart from this final
                ' command byte.
                WriteString(StringTable.GetString16())
                Sleep(100)

                attempts = 0
                received = StringTable.GetString1()
                Do While attempts <= 3
                    chunk = StringTable.GetString1()
                    ' Collects at least seven header characters over up to four reads. The header
                    ' is then validated exactly as in DownloadRecording, but the frequency byte is
                    ' not used.
                    If ReadString(chunk) Then
                        received &= chunk
                        If Len(received) >= 7 Then
                            Exit Do
                        End If
                    End If
                    attempts += 1
                Loop

                If Len(received) = 7 And Left(received, 1) = StringTable.GetString9() Then
                    byteValue = CByte(Asc(Mid(received, 4, 1)))
                    expectedLength = CInt(byteValue * 2 ^ 24)
                    byteValue = CByte(Asc(Mid(received, 5, 1)))
                    expectedLength = CInt(expectedLength + byteValue * 2 ^ 16)
                    byteValue = CByte(Asc(Mid(received, 6, 1)))
                    expectedLength = CInt(expectedLength + byteValue * 2 ^ 8)
                    byteValue = CByte(Asc(Mid(received, 7, 1)))
                    expectedLength = expectedLength + byteValue

                    WriteString(StringTable.GetString12())
                    Sleep(50)

                    attempts = 0
                    received = StringTable.GetString1()
                    Do
                        chunk = StringTable.GetString1()
                        ' Each successful read is followed by a 100 ms pause, so data arrives in
                        ' larger chunks. Eleven consecutive empty or failed reads end the
                        ' transfer.
                        If ReadString(chunk) Then
                            Sleep(100)
                            If chunk.Length > 0 Then
                                If chunk = StringTable.GetString13() And chunk.Length = 1 Then
                                    Exit Do
                                End If
                                attempts = 0
                                received &= chunk
                                MyBase.OnDownloadStatusChanged(New OximeterDownloadStatusEventArgs(index, received.Length, received.Length, expectedLength))
                            Else
                                Sleep(100)
                                attempts += 1
                            End If
                        Else
                            WriteString(StringTable.GetString12())
                            attempts += 1
                            Sleep(100)
                        End If
                    Loop While attempts <= FT_FAILED_TO_WRITE_DEVICE

                    ' Only the raw data is stored; SampleCount and MainsFrequency are not set on
                    ' this path.
                    recordings(index).RawData = received
                End If
            End If

            CloseDevice()
        Loop While retry AndAlso retryCount < 3
    End Sub

    ''' <summary>
    ''' The device echoes the command character in front of its reply, so the model text is
    ''' everything after that first character. On any other reply deviceModel is left unchanged.
    ''' </summary>
    Private Sub LoadDeviceModel()
        Dim response As String = SendCommand(StringTable.GetString17())
        If Left(response, 1) = StringTable.GetString17() Then
            deviceModel = Mid(response, 2)
        End If
    End Sub

    ''' <summary>
    ''' Caches the model text. It asks the device again only while the cache is Nothing or its
    ''' trimmed text equals StringTable.GetString1().
    ''' </summary>
    Public Function GetDeviceModel() As String
        If deviceModel Is Nothing Then
            LoadDeviceModel()
        ElseIf Trim(deviceModel) = StringTable.GetString1() Then
            LoadDeviceModel()
        End If
        Return deviceModel
    End Function

    ''' <summary>
    ''' Fetches the recording directory with one command and decodes fixed 14-byte entries into new
    ''' OximeterRecordingFile objects. They are stored at the index equal to each entry's record
    ''' number. The reply starts with an echo of the command character, and Chr(255) marks its end.
    ''' </summary>
    Private Sub LoadRecordingList()
        Dim response As String = SendCommand(StringTable.GetString18())
        Dim part As String
        Dim position As Integer

        ' If the end marker has not arrived with the first reply, up to four more reads are
        ' appended until it appears.
        If InStr(response, Chr(255)) = 0 Then
            For position = 0 To 3
                part = StringTable.GetString1()
                If ReadString(part) Then
                    response &= part
                    If InStr(response, Chr(255)) > 0 Then
                        Exit For
                    End If
                End If
            Next
        End If

        ' Decodes the reply only when it starts with the echo of the command; otherwise the
        ' recordings array is left unchanged.
        If Left(response, 1) = StringTable.GetString18() Then
            ' Cuts off anything received after the first Chr(255), keeping the marker itself.
            If Right(response, 1) <> Chr(255) Then
                response = Left(response, InStr(response, Chr(255)))
            End If
            ' Drops the echo character so position 1 is the start of the first 14-byte entry.
            response = Mid(response, 2)

            Dim yearByte, monthByte, dayByte, hourByte, minuteByte, secondByte As Byte
            Dim recordNumber As Integer
            ' With the trailing marker still present the length is 14n + 1, and CInt rounds it
            ' down. For example, two entries leave 29 characters, and 29 / 14 = 2.07 gives 2.
            Dim recordCount As Integer = CInt(Len(response) / 14)
            Dim resized As Boolean = False

            ' Sizes the array before the first entry is seen. The first entry's record number then
            ' sets the final upper bound, so record numbers in later entries must not exceed it.
            ReDim Preserve recordings(recordCount)

            For position = 0 To recordCount - 1
                ' FT_EEPROM_NOT_PRESENT and FT_FLOW_RTS_CTS are used here as the numbers 14 (entry
                ' size) and 256 (byte weight). The record number is the first two bytes of the
                ' entry, high byte first: bytes 0 and 5 give record 5.
                recordNumber = Asc(Mid(response, position * FT_EEPROM_NOT_PRESENT + 1, 1)) * FT_FLOW_RTS_CTS
                recordNumber = recordNumber + Asc(Mid(response, position * FT_EEPROM_NOT_PRESENT + 2, 1))

                ' Only the first entry resizes the array; ReDim Preserve keeps entries already
                ' stored.
                If Not resized Then
                    ReDim Preserve recordings(recordNumber)
                    resized = True
                End If

                If recordNumber > 0 Then
                    recordings(recordNumber) = New OximeterRecordingFile()
                    recordings(recordNumber).RecordingId = CShort(recordNumber)

                    ' Each date and time byte is BCD. Hex of the byte's code, read back as
                    ' decimal, gives the number: byte &H12 becomes "12" and then 12. Bytes 3 to 8
                    ' hold year within the century, month, day, hour, minute and second.
                    yearByte = CByte(Val(Hex(Asc(Mid(response, position * FT_EEPROM_NOT_PRESENT + 3, 1)))))
                    monthByte = CByte(Val(Hex(Asc(Mid(response, position * FT_EEPROM_NOT_PRESENT + 4, 1)))))
                    dayByte = CByte(Val(Hex(Asc(Mid(response, position * FT_EEPROM_NOT_PRESENT + 5, 1)))))
                    hourByte = CByte(Val(Hex(Asc(Mid(response, position * FT_EEPROM_NOT_PRESENT + 6, 1)))))
                    minuteByte = CByte(Val(Hex(Asc(Mid(response, position * FT_EEPROM_NOT_PRESENT + 7, 1)))))
                    secondByte = CByte(Val(Hex(Asc(Mid(response, position * FT_EEPROM_NOT_PRESENT + 8, 1)))))
                    recordings(recordNumber).StartTime = New DateTime(2000 + yearByte, monthByte, dayByte, hourByte, minuteByte, secondByte)

                    hourByte = CByte(Val(Hex(Asc(Mid(response, position * FT_EEPROM_NOT_PRESENT + 9, 1)))))
                    minuteByte = CByte(Val(Hex(Asc(Mid(response, position * FT_EEPROM_NOT_PRESENT + FT_FAILED_TO_WRITE_DEVICE, 1)))))
                    secondByte = CByte(Val(Hex(Asc(Mid(response, position * FT_EEPROM_NOT_PRESENT + FT_EEPROM_READ_FAILED, 1)))))
                    ' Bytes 9 to 11 hold a BCD duration in hours, minutes and seconds, converted
                    ' to seconds. For example, 01:30:00 gives 3600 + 1800 = 5400.
                    recordings(recordNumber).ExpectedBlockCount = hourByte * 3600 + minuteByte * 60 + secondByte
                    ' EndTime is derived from the start time plus that duration, not read from the
                    ' device. Byte 12 gives ReservedFlag, and bytes 13 and 14 of each entry are
                    ' not read.
                    recordings(recordNumber).EndTime = recordings(recordNumber).StartTime.Add(New TimeSpan(0, 0, CInt(recordings(recordNumber).ExpectedBlockCount)))
                    recordings(recordNumber).ReservedFlag = CByte(Val(Hex(Asc(Mid(response, position * FT_EEPROM_NOT_PRESENT + FT_EEPROM_WRITE_FAILED, 1)))))
                Else
                    ' A record number of zero discards the whole list and ends the directory.
                    recordings = Nothing
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Always refetches the directory by clearing the cache first. It then returns GetRecordingAt
    ''' for record numbers 1 to count, which also fills RecordingsByStartTime.
    ''' </summary>
    Public Overrides Function GetRecordings() As List(Of IOximeterRecording)
        Dim result As New List(Of IOximeterRecording)
        recordings = Nothing
        Dim number As Integer = 0
        Dim count As Integer = RecordingCount()
        Sleep(20)

        ' Indexing starts at 1 because slot 0 of the array is never used for a recording.
        While number < count
            number += 1
            result.Add(GetRecordingAt(number))
        End While

        Return result
    End Function

    ''' <summary>
    ''' Loads the directory on first use. When the array is still Nothing afterwards, for example
    ''' after an empty or rejected listing, the count is 0.
    ''' </summary>
    Public Function RecordingCount() As Integer
        If recordings Is Nothing Then
            LoadRecordingList()
        End If

        Dim count As Integer
        If recordings Is Nothing Then
            count = 0
        Else
            ' The highest index, not the number of stored entries. Slot 0 is never filled, so a
            ' list with records 1 to 5 gives 5.
            count = recordings.Length - 1
        End If

        Return count
    End Function

    ''' <summary>
    ''' Forwards progress events raised by a recording object to this device's own download-status
    ''' event.
    ''' </summary>
    Private Sub RecordingDownloadStatusChanged(ByVal sender As Object, ByVal e As OximeterDownloadStatusEventArgs)
        OnDownloadStatusChanged(e)
    End Sub

    ''' <summary>
    ''' Downloads the device recordings matching each recording of the study, found by start time.
    ''' It then interprets each downloaded recording's raw data into a SleepData object. The
    ''' downloaded recordings are returned in study order.
    ''' </summary>
    Public Overrides Function GetAndInterpretRecordings(ByVal study As SleepStudy) As List(Of IOximeterRecording)
        Dim result As New List(Of IOximeterRecording)
        Dim sleepDataList As New List(Of SleepData)
        Dim studyRecording As IOximeterRecording

        ' Each lookup goes through GetRecordingByStartTime, which starts a full download, so this
        ' loop talks to the device once per study recording.
        For Each studyRecording In study.Recordings
            result.Add(GetRecordingByStartTime(studyRecording.StartTime))
        Next

        For Each recording As IOximeterRecording In result
            ' The handler is removed first, so a recording seen again raises each progress event once.
            RemoveHandler CType(recording, OximeterDownloadStatusEvent).IOximeterDownloadStatusChanged, AddressOf RecordingDownloadStatusChanged
            AddHandler CType(recording, OximeterDownloadStatusEvent).IOximeterDownloadStatusChanged, AddressOf RecordingDownloadStatusChanged
            ' The SleepData gets the recording's start and end dates before interpretation, and
            ' InterpretOximeterRecordingRawData receives it as an argument.
            Dim data As New SleepData()
            data.EndDate = recording.EndTime
            data.StartDate = recording.StartTime
            data.TestData = recording.InterpretOximeterRecordingRawData(data)
            sleepDataList.Add(data)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Throws KeyNotFoundException when startTime has not been registered by GetRecordingAt. A
    ''' matching entry triggers a fresh download through RefreshRecording.
    ''' </summary>
    Public Overrides Function GetRecordingByStartTime(ByVal startTime As DateTime) As IOximeterRecording
        Return RefreshRecording(RecordingsByStartTime(startTime))
    End Function

    ''' <summary>
    ''' Returns the cached directory entry for a record number without downloading data. The index
    ''' must be within the array bounds set by LoadRecordingList. Along the way it flags suspect
    ''' entries and records the start time in RecordingsByStartTime.
    ''' </summary>
    Public Function GetRecordingAt(ByVal index As Integer) As OximeterRecordingFile
        If recordings Is Nothing Then
            LoadRecordingList()
        End If

        If Not IsNothing(recordings(index)) Then
            ' RawData equal to the single terminator character means the device sent no samples,
            ' so the recording is marked as not downloaded.
            If Not IsNothing(recordings(index).RawData) AndAlso recordings(index).RawData.Equals(StringTable.GetString13()) Then
                recordings(index).DataSuccessfullyDownloaded = False
            End If

            ' Marks the recording as not downloaded when the listed duration and the duration
            ' computed by the recording object differ by more than one second. For example, 3600
            ' against 3598 does this. Neither check sets the flag back to True.
            If Math.Abs(recordings(index).ExpectedBlockCount - recordings(index).ComputeDurationSeconds()) > 1 Then
                recordings(index).DataSuccessfullyDownloaded = False
            End If

            ' Re-registering replaces any earlier index for the same start time, so the newest
            ' listing wins.
            If Not IsNothing(recordings(index).StartTime) Then
                If RecordingsByStartTime.ContainsKey(recordings(index).StartTime) Then
                    RecordingsByStartTime.Remove(recordings(index).StartTime)
                End If
                RecordingsByStartTime.Add(recordings(index).StartTime, index)
            End If
        End If

        Return recordings(index)
    End Function

    ''' <summary>
    ''' Downloads (or downloads again) the data for one record number. The entry is reset, the clock
    ''' cache cleared and DownloadRecording run, then the announced length is copied into
    ''' DataLength.
    ''' </summary>
    Public Function RefreshRecording(ByVal index As Integer) As OximeterRecordingFile
        If recordings Is Nothing Then
            LoadRecordingList()
        End If

        recordings(index).Refresh()
        ClearClockValues()
        DownloadRecording(index)
        recordings(index).DataLength = recordings(index).SampleCount

        Return recordings(index)
    End Function

    Public Sub ReloadRecordings()
        LoadRecordingList()
    End Sub

    Public Sub ClearRecordings()
        recordings = Nothing
    End Sub

    Public Function GetDeviceIndex() As Integer
        Return deviceIndex
    End Function

    ''' <summary>
    ''' Sends one command on a fresh connection and returns the first non-empty reply. Up to four
    ''' connection attempts are made 500 ms apart; if all fail, StringTable.GetString1() is returned
    ''' without writing anything. Replies are polled up to four times at 100 ms intervals, and the
    ''' device is closed afterwards.
    ''' </summary>
    Private Function SendCommand(ByVal command As String) As String
        Dim result As String
        Dim attempt As Integer
        Dim response As String = StringTable.GetString1()

        CloseDevice()
        Sleep(100)

        attempt = 0
        While attempt <= 3
            If InitializeDevice() Then
                Exit While
            End If
            attempt += 1
            Sleep(500)
        End While

        ' attempt is only above 3 when all four InitializeDevice calls failed, because a success
        ' exits the loop first.
        If attempt > 3 Then
            result = StringTable.GetString1()
        Else
            Sleep(100)
            WriteString(command)

            ' When no read succeeds, response holds the value ReadString assigned on its last
            ' failed call.
            For attempt = 0 To 3
                Sleep(100)
                If ReadString(response) Then
                    Exit For
                End If
            Next

            ' The connection is closed after every command, so each SendCommand call reopens and
            ' reconfigures the device.
            CloseDevice()
            result = response
        End If

        Return result
    End Function

    ''' <summary>
    ''' Resets both cached times to DateTime.MinValue. It is called from Refresh, RefreshRecording
    ''' and both property getters.
    ''' </summary>
    Private Sub ClearClockValues()
        clockTime = DateTime.MinValue
        syncTime = DateTime.MinValue
    End Sub

    ''' <summary>
    ''' The getter does not query the device; it clears the cache first and so returns
    ''' DateTime.MinValue. The setter sends the new time to the device.
    ''' </summary>
    Public Overrides Property Clock() As DateTime
        Get
            ClearClockValues()
            Return clockTime
        End Get
        Set(ByVal value As DateTime)
            Dim hourValue, minuteValue, secondValue As Byte
            ' Each formatted field is parsed as hexadecimal, which turns decimal digits into BCD.
            ' The hour shows this directly: 13 becomes "13", then &H13.
            Dim yearValue As Byte = Byte.Parse(Format(value, StringTable.GetString19()), NumberStyles.HexNumber)
            Dim monthValue As Byte = Byte.Parse(Format(value, StringTable.GetString20()), NumberStyles.HexNumber)
            Dim dayValue As Byte = Byte.Parse(Format(value, StringTable.GetString21()), NumberStyles.HexNumber)
            hourValue = Byte.Parse(CStr(Hour(value)), NumberStyles.HexNumber)
            minuteValue = Byte.Parse(Format(value, StringTable.GetString22()), NumberStyles.HexNumber)
            secondValue = Byte.Parse(Format(value, StringTable.GetString23()), NumberStyles.HexNumber)

            'Connect with the device
            If InitializeDevice() Then
                ' Command byte followed by six BCD bytes (year, month, day, hour, minute, second)
                ' with 10 ms between them. No reply is read, and the device is closed whether or
                ' not the connection succeeded.
                WriteString(StringTable.GetString24())
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
                WriteString(Chr(yearValue))
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
                WriteString(Chr(monthValue))
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
                WriteString(Chr(dayValue))
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
                WriteString(Chr(hourValue))
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
                WriteString(Chr(minuteValue))
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
                WriteString(Chr(secondValue))
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
            End If

            CloseDevice()
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the last value set in this instance. The setter stores the value locally
    ''' before attempting to send it, so the cache changes even if the device cannot be reached.
    ''' </summary>
    Public Overrides Property Body() As UShort
        Get
            ClearClockValues()
            Return bodyValue
        End Get
        Set(ByVal value As UShort)
            ' Splits the 16-bit value into two bytes sent high first. For example, 1000 (&H03E8)
            ' gives 3 and 232.
            Dim highPart As Integer = value And &HFF00
            highPart = CInt(highPart / 256)
            Dim lowPart As Integer = value And &HFF
            bodyValue = value

            'Connect with the device
            If InitializeDevice() Then
                WriteString(StringTable.GetString25())
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
                WriteString(Chr(highPart))
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
                WriteString(Chr(lowPart))
                Sleep(FT_FAILED_TO_WRITE_DEVICE)
            End If

            CloseDevice()
        End Set
    End Property

    ''' <summary>
    ''' Returns the cached sync time, which ClearClockValues keeps at DateTime.MinValue and
    ''' SetSyncTime does not update.
    ''' </summary>
    Public Function GetSyncTime() As DateTime
        Return syncTime
    End Function

    ''' <summary>
    ''' Sends a command byte followed by the hour and minute in BCD; the date part of value is
    ''' ignored and no reply is read.
    ''' </summary>
    Public Sub SetSyncTime(ByVal value As DateTime)
        ' Same decimal-to-BCD trick as the Clock setter: minute 45 becomes "45", then &H45.
        Dim hourValue As Integer = Integer.Parse(CStr(Hour(value)), NumberStyles.HexNumber)
        Dim minuteValue As Integer = Integer.Parse(CStr(Minute(value)), NumberStyles.HexNumber)

        'Connect with the device
        If InitializeDevice() Then
            WriteString(StringTable.GetString26())
            Sleep(FT_FAILED_TO_WRITE_DEVICE)
            WriteString(Chr(hourValue))
            Sleep(FT_FAILED_TO_WRITE_DEVICE)
            WriteString(Chr(minuteValue))
            Sleep(FT_FAILED_TO_WRITE_DEVICE)
        End If

        CloseDevice()
    End Sub

    ' Clears the saved records
    Public Function EraseStorage() As Boolean
        ' Success is decided only by whether the last reply equals StringTable.GetString28().
        Dim result As Boolean
        Dim attempt As Integer
        Dim response As String = StringTable.GetString1()

        'Connect with the device
        If InitializeDevice() Then
            ' After the erase command, replies are polled every 100 ms for up to 20 tries, about
            ' two seconds.
            WriteString(StringTable.GetString27())

            'Retry a few times till we get a response
            attempt = 0
            Do
                Sleep(100)
                If ReadString(response) AndAlso response = StringTable.GetString28() Then
                    Exit Do
                End If
                attempt += 1
            Loop While attempt < 20
        End If

        ' The cached directory is discarded even when the erase was not confirmed, so the next
        ' listing rereads the device.
        recordings = Nothing
        CloseDevice()

        If response = StringTable.GetString28() Then
            result = True
        Else
            result = False
        End If

        Return result
    End Function

    Public Overrides ReadOnly Property SerialNumber() As String
        Get
            Return serialNumberText
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return descriptionText
        End Get
    End Property

    ''' <summary>
    ''' Creates one OximeterDevice per device the driver reports, numbered from 0. Any exception,
    ''' including a missing driver library, is caught and yields the devices added so far, usually
    ''' none.
    ''' </summary>
    Public Shared Function EnumerateDevices() As ArrayList
        Dim deviceCount As Integer
        Dim devices As New ArrayList

        Try
            Dim deviceNumber As Integer
            Dim device As OximeterDevice
            ' With FT_LIST_NUMBER_ONLY the driver writes the device count into deviceCount, and
            ' this buffer is only a placeholder argument.
            Dim buffer As String = StringTable.GetString4()

            'Get list of connected FTDI devices
            If FT_ListDevices(deviceCount, buffer, FT_LIST_NUMBER_ONLY) = FT_OK Then
                ' Each constructor call reads that device's serial number and description from the
                ' driver list without opening it.
                For deviceNumber = 0 To deviceCount - 1
                    device = New OximeterDevice(deviceNumber)
                    devices.Add(device)
                Next
            End If
        Catch ex As DllNotFoundException
        Catch ex As Exception
        End Try

        Return devices
    End Function

#Region "Constructors"
    ''' <summary>
    ''' Used by FindOximeters; this instance has no device index set beyond the default 0 and no
    ''' serial number or description loaded.
    ''' </summary>
    Public Sub New()
        ApplyDefaultSettings()
    End Sub

    Private Sub ApplyDefaultSettings()
        'Minolta 300I settings
        baudRate = FT_BAUD_115200
        ' Default line settings of 8 data bits, 1 stop bit, no parity and RTS/CTS flow control.
        ' InitializeDevice applies them on every connect.
        wordLength = FT_BITS_8
        stopBits = FT_STOP_BITS_1
        parity = FT_PARITY_NONE
        flowControl = FT_FLOW_RTS_CTS
    End Sub

    ''' <summary>
    ''' Binds the instance to driver list position index. Serial number and description are read
    ''' now, while InitializeDevice opens the device later by the same index.
    ''' </summary>
    Public Sub New(ByVal index As Integer)
        LoadSerialNumber(index)
        LoadDescription(index)
        deviceIndex = index
        ApplyDefaultSettings()
    End Sub
#End Region

    Public Overrides ReadOnly Property IsConnected() As Boolean
        Get
            ' The device counts as connected when it echoes the probe command character. A failed
            ' connection returns StringTable.GetString1() instead, so the comparison depends on
            ' that value differing from the probe.
            Return SendCommand(StringTable.GetString29()) = StringTable.GetString29()
        End Get
    End Property

    ''' <summary>
    ''' Signature for the DownloadProgress event: record index, bytes received, bytes processed and
    ''' total bytes expected.
    ''' </summary>
    Public Delegate Sub DownloadProgressHandler(ByVal recordingIndex As Long, ByVal bytesReceived As Long, ByVal bytesProcessed As Long, ByVal bytesExpected As Long)

End Class
