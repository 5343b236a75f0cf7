' Declares the enumerations for memory areas, request kinds, device and protocol choices, result
' codes and serial line settings, with no state or logic.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports System.IO.Ports


''' <summary>
''' Values skip 2, so an integer 2 converted to this type matches no named member.
''' </summary>
Public Enum MemTypes
  OutputCoils_0 = 0
  InputCoils_1 = 1
  InputRegisters_3 = 3
  HoldingRegisters_4 = 4
End Enum

Public Enum PLCFunctionTypes
  READ = 0
  WRITE = 1
  CONNECT = 2
  WRITE_SINGLE = 3
  RAW_BYTE_WRITE = 4
  DIAGNOSTIC = 8
End Enum

Public Enum DeviceTypes
  Modicon
  Enron
End Enum

Public Enum CFCModeTypes
  parCFCDisabled
  parCFCCodeOnly
  parCFCSpecifyBytes
End Enum

Public Enum ProtocolTypes
  ASCII
  RTU
  ModTCPIP
End Enum

Public Enum ErrorCodes
  ERR_SUCCESS
  ERR_TIMEOUT
  ERR_FUNCTION
  ERR_LENGTH
  ''' <summary>
  ''' The explicit 6 skips 4 and 5, and later members count up from it, so ERR_PLCNOTFOUND is 17.
  ''' </summary>
  ERR_CONNCLOSED = 6
  ERR_TOOFEWBYTES
  ERR_DIDNTCONNECT
  ERR_ALREADYCLOSED
  ERR_TOOMANYBYTES
  ERR_BADCHKSUM
  ERR_NOCOLON
  ERR_NOCRLF
  ERR_UNSOLICITED
  ERR_CTSTIMEOUT
  ERR_WRITEFAIL
  ERR_PLCNOTFOUND

  ERR_SYSTEM = 100
  ERR_EXCEPTION = 1000
End Enum

Public Class SerialSettings
  'Options are indicated by enumerations only, not by string properties.

  Public Enum BaudRate
    ''' <summary>
    ''' Each value is the member's position, not the speed, so baud9600 is 6.
    ''' </summary>
    baud110
    baud300
    baud600
    baud1200
    baud2400
    baud4800
    baud9600
    baud14400
    baud19200
    baud38400
    baud56000
    baud57600
    baud115200
    baud128000
    baud256000
  End Enum

  Public Enum Parity
    parityNone
    parityOdd
    parityEven
    parityMark
    paritySpace
  End Enum

  Public Enum DataBits
    dataBits4
    dataBits5
    dataBits6
    dataBits7
    dataBits8
  End Enum

  Public Enum StopBits
    stopBits1
    stopBits1_5
    stopBits2
  End Enum

  Public Enum RTSMode
    rtsDisable 'false
    rtsEnable 'true
    rtsHandshake
    rtsToggle
  End Enum

  Public Enum DTRMode
    dtrDisable 'false
    dtrEnable 'true
    dtrHandshake
  End Enum

End Class
