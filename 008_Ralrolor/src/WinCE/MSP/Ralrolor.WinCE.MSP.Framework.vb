' Defines the shared vocabulary of the device messaging layer: numeric command codes, device-side
' registry value type codes, a name-and-kind pair for registry values, and the two interfaces by
' which a transfer agent takes a Command and hands back a response that callers tell apart by
' type.
Option Explicit On
Option Strict On
Option Infer Off



Namespace WinCE.MSP

#Region " Enumerations "

#Region " Remote Device Command Types "

''' <summary>
''' Device-level commands use low codes; file system and registry commands start at &amp;H80, and
''' &amp;H8C and &amp;H8D are not assigned here.
''' </summary>
Friend Enum RemoteDeviceCommandType As Integer

    Reset = &H0
    GetSetInfo = &H2
    GetSetClock = &H7

    GetSetRegistryValue = &H80
    GetSetFileData = &H81

    GetFileSystemItemList = &H82
    GetFileSystemItemExists = &H83
    FileSystemItemCreate = &H84
    FileSystemItemCopy = &H85
    FileSystemItemMove = &H86
    FileSystemItemDelete = &H87

    GetRegistryItemList = &H88
    RegistryItemCreate = &H89
    RegistryItemDelete = &H8A

    GetFileSystemItemAttributes = &H8B

    GetLongRunningStatus = &H8E
    GetLastException = &H8F

End Enum

#End Region

#Region " Remote Device Registry Value Types "

''' <summary>
''' Numbering follows the Win32 REG_* type codes.
''' </summary>
Friend Enum RdcsRegistryValueKind As Integer

    REG_SZ = 1                      ' Unicode nul terminated string
    REG_BINARY = 3                  ' Free form binary
    REG_DWORD = 4                   ' 32-bit number
    REG_MULTI_SZ = 7                ' Multiple Unicode strings
    REG_QWORD = 11                  ' 64-bit number

End Enum

#End Region

#End Region

#Region " Structures "

#Region " Registry Value Description "

Friend Structure RegistryValueDescription
    Public Name As String
    Public Kind As Microsoft.Win32.RegistryValueKind
End Structure

#End Region

#End Region

#Region " Interfaces "

#Region " Transfer Agent "

''' <summary>
''' Callers such as WinCEDevice test the type of the returned object after each call, for example
''' for TimeoutResponse.
''' </summary>
Friend Interface ITransferAgent

    Function SendData(ByVal packet As Command) As IResponse

End Interface

#End Region

#Region " Response "

''' <summary>
''' Marker of what SendData hands back: a typed response, or TimeoutResponse, BadCRCResponse or
''' ErrorResponse.
''' </summary>
Friend Interface IResponse
End Interface

#End Region

#End Region

End Namespace
