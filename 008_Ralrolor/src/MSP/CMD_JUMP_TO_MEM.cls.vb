Namespace MSP
''' <summary>
''' Unlike the summary classes, this class builds the whole command frame in Pack and reads the
''' reply in Parse.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Friend Class CMD_JUMP_TO_MEM
    Inherits CCMD
    Implements ICMD_JUMP_TO_MEM

    Public Const ClassId As String = "4525D21C-993C-4e64-B7ED-9A035BB86C5C"
    Public Const InterfaceId As String = "408FCBAD-4274-41c5-8692-BC773F12D753"
    Public Const EventsId As String = "B5681AC4-BDC0-480b-86BF-DA825E35C62F"


    '*********************************************************************************
    'CREATION INFORMATION:
    '
    'Message Name:  JUMP_TO_MEM 
    'Version:       1.2.3.38
    'Purpose:       Commands the module to jump to either RAM or FLASH at the memory 
    '               address specified. It is the responsibility of the host to ensure 
    '               that the address points to valid code in the respective memory 
    '               type; if it is not the module will not be able to communicate or
    '               perform any functions. This command is used internally during code
    '               download and should only to be sent by advanced users who know 
    '               exactly the effect this command has on module functionality.
    '
    'GROUP:         17 = DATA STRUCTURE OPERATION
    'INDEX:         35 (35 = Jump To Memory)
    'APPLICABLE TO:                 APPLICATION
    'ATTRIBUTES FOR EACH COMMAND
    '               *****************3  =  ERASABLE, 
    '*********************************************************************************


#Region "Structures & Enumerations "
    ''' <summary>
    ''' Pack compares these two enums by value, so each operation must be paired with the reference
    ''' of the same number: JUMPMEM_TO_RAM (0) with RAMFLASH (0), and JUMPMEM_TO_FLASH (1) with
    ''' RUNNINGCODE (1). A member added to one enum without a match in the other can never pass
    ''' Pack.
    ''' </summary>
    Public Enum EJumpOperation As Integer
        JUMPMEM_TO_RAM = &H0
        JUMPMEM_TO_FLASH = &H1
    End Enum

    Public Enum EJumpReference As Integer
        RAMFLASH = &H0
        RUNNINGCODE = &H1
    End Enum

#End Region

#Region " Class Variables "
    'Command Elements:
    Private _Cmd_DestAddress As CAddress
    Private _Cmd_MemAddress As UInt32
    Private _Cmd_Operation As EJumpOperation
    Private _Cmd_Reference As EJumpReference

    'Response Elements:
    Private _Rsp_StatusIndividual As CMessage.EStatusIndividual
    Private _Rsp_StatusGeneral As CMessage.EStatusGeneral
#End Region

#Region " Constructors "
    Public Sub New()
        Init()
    End Sub

    Public Sub New(ByVal CopyFrom As CMD_JUMP_TO_MEM)
        'Copy constructor lowers efficiency.  May be allowed during debug.
        Throw New System.Exception("Copy construction not fully implemented.")
    End Sub

    Private Sub Init()
        ' Created before ClearCmd, which calls _Cmd_DestAddress.Init() and would fail on Nothing.
        _Cmd_DestAddress = New CAddress
        _TimeoutOverride = 0 'Use default timeout value

        'Init ancestor classes.
        Command.Init()
        Response.Init()

        ClearCmd()
        ClearRsp()
    End Sub

    ''' <summary>
    ''' The defaults pair operation 0 with reference 0, so a freshly built command passes the check
    ''' in Pack.
    ''' </summary>
    Private Sub ClearCmd()
        _Cmd_DestAddress.Init()
        _Cmd_MemAddress = 0
        _Cmd_Operation = EJumpOperation.JUMPMEM_TO_RAM
        _Cmd_Reference = EJumpReference.RAMFLASH
    End Sub

    Private Sub ClearRsp()
        _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
        _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
    End Sub
#End Region

#Region "Properties "
    Public Property Cmd_DestAddress() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.AnsiBStr)> String Implements ICMD_JUMP_TO_MEM.Cmd_DestAddress
        Get
            Cmd_DestAddress = _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal Value As String)
            _Cmd_DestAddress.FullAddress = Value
        End Set
    End Property
    Public Property Cmd_MemAddress() As Integer Implements ICMD_JUMP_TO_MEM.Cmd_MemAddress
        Get
            Cmd_MemAddress = _Cmd_MemAddress
        End Get
        Set(ByVal Value As Integer)
            ' Negative values raise ArgumentException. The accepted range of 0 to 2147483647 fits
            ' the unsigned field.
            If (Value < 0) Or (Value > &H7FFFFFFF) Then
                Throw New System.ArgumentException("Must be an integer value between 0 and 2147483647")
            End If
            _Cmd_MemAddress = Value
        End Set
    End Property
    Public Property Cmd_Operation() As EJumpOperation Implements ICMD_JUMP_TO_MEM.Cmd_Operation
        Get
            Cmd_Operation = _Cmd_Operation
        End Get
        Set(ByVal Value As EJumpOperation)
            _Cmd_Operation = Value
        End Set
    End Property
    Public Property Cmd_Reference() As EJumpReference Implements ICMD_JUMP_TO_MEM.Cmd_Reference
        Get
            Cmd_Reference = _Cmd_Reference
        End Get
        Set(ByVal Value As EJumpReference)
            _Cmd_Reference = Value
        End Set
    End Property
    Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_JUMP_TO_MEM.Rsp_StatusIndividual
        Get
            Rsp_StatusIndividual = _Rsp_StatusIndividual
        End Get
    End Property
    Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_JUMP_TO_MEM.Rsp_StatusGeneral
        Get
            Rsp_StatusGeneral = _Rsp_StatusGeneral
        End Get
    End Property
#End Region

#Region " Methods "

    'Starting with a completely populated command object, format command packet:
    Friend Overrides Sub Pack()
        Dim i As Int32

        'Ensure Command Element for Reference  and Cmd_Operation are consistant.
        If _Cmd_Operation <> _Cmd_Reference Then
            Throw New System.Exception("RefNumber does not match CmdOperation")
        End If

        Command.Init()
        Command.Preamble1 = CMessage.EPreamble1.COMMAND                         'Byte, 
        Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING             'Byte, 
        Command.Length = 0                                                      'Byte, 
        Command.SrceAddress = &HF0                                              'Byte, 
        Command.DestAddress = _Cmd_DestAddress.NetworkAddress                   'Byte,
        ' 35 is the index given in the header. Command2 and Command3 carry the operation and the
        ' reference.
        Command._Command1 = 35                                                  'Byte, 
        Command.Command2 = _Cmd_Operation                                       'Byte, 
        Command.Command3 = _Cmd_Reference                                       'Byte, 
        Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE    'Byte, 
        Command.Counter = 0                                                     'Byte, 
        ' The address goes out most significant byte first. On a little-endian host, &H00012345
        ' gives 45 23 01 00 from GetBytes, and the loop reverses it to Data(0..3) = 00 01 23 45.
        Command.Data = New Byte(3) {0, 0, 0, 0}
        Dim CnvtBytes As Byte() = System.BitConverter.GetBytes(_Cmd_MemAddress) 'UInt32, 
        For i = 0 To 3
            Command.Data(i) = CnvtBytes(3 - i)
        Next

        ' The extended source repeats the &HF0 used for SrceAddress.
        Command.ExtendedSrce = New Byte() {&HF0, &HF0, &HF0}                    'Byte(2, 
        Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)               'Byte(2

        Exit Sub
    End Sub

    'Starting with a response, completely populate the response object
    Friend Overrides Sub Parse()
        ' Cleared first, so a reply without data reports StatusIndividual as GOOD rather than a
        ' value left over from an earlier Parse.
        ClearRsp()
        _Rsp_StatusGeneral = Response.Status

        ' A zero-length reply carries only the general status. Otherwise exactly one data byte is
        ' expected, and any other length throws after StatusGeneral is already set.
        If Response.Length <> 0 Then
            Dim ExpectedLength As Int16 = 1
            If ExpectedLength <> Response.Length Then
                Throw New System.Exception("Unexpected length of data payload, aborting")
            End If

            _Rsp_StatusIndividual = Response.Data(0)                                        'Byte
        End If

    End Sub

#End Region

End Class
End Namespace
