Imports System.Text

Namespace MSP
    '/// <summary>
    '/// Base class for all command-response objects.
    '/// </summary>
    <Runtime.InteropServices.ComVisible(True)> _
    <Runtime.InteropServices.ClassInterfaceAttribute(Runtime.InteropServices.ClassInterfaceType.None)> _
    Public MustInherit Class CCMD
        Implements ICMD

#Region "Class constants"

        Public Const ClassId As String = "C744F3B3-54B4-4dcc-9674-20642096EDC7"
        Public Const InterfaceId As String = "59E18C3B-821B-4ab4-9122-9E5296F98FA7"
        Public Const EventsId As String = "1848A528-FB41-4299-B6DA-308E261B23C1"

#End Region

#Region "Public interface"

        '/// <summary>
        '/// Default Constructor Class
        '/// </summary>
        Protected Sub New()
            Init()
        End Sub

        '/// <summary>
        '/// Copy Constructor Class
        '/// </summary>
        '/// <param name="CopyFrom">An existing CCMD object to copy</param>
        Protected Sub New(ByVal CopyFrom As CCMD)
            Throw New Exception("Copy construction not fully implemented")
        End Sub

        ''' <summary>
        ''' This runs in the base constructor before any derived constructor body. Derived Init
        ''' methods can therefore call Command.Init and Response.Init on the objects created here.
        ''' </summary>
        Private Sub Init()
            Command = New CMessage
            Response = New CMessage

            _TimeoutOverride = 0

            _ForceToComModuleAtSpecifiedNetAddress = False
        End Sub

        Public Property TimeoutOverride() As Integer Implements ICMD.TimeoutOverride
            '/// <summary>
            '/// The response timeout is automatically calculated by the base message class during message encoding/transmission.
            '/// This property overrides that setting, which can be useful for command-response functions that are known to
            '/// take and unusually long time to complete, but in general should be left at the default value of zero, of
            '/// which will not override the timout calculation.
            '/// Must be an integer value between 0 and 65535.
            '/// </summary>

            Get
                Return _TimeoutOverride
            End Get
            Set(ByVal value As Integer)
                ' The Integer is checked before narrowing, so out-of-range input raises
                ' ArgumentException rather than an overflow from CType. Zero means no override.
                If value < 0 Or value > UInt16.MaxValue Then
                    Throw New ArgumentException("Must be an integer value between 0 and 65535")
                End If
                _TimeoutOverride = CType(value, UInt16)
            End Set
        End Property

#End Region

#Region "Private data and methods"

        '/// <summary>
        '/// Command message sent to the device
        '/// </summary>
        Friend Command As CMessage

        '/// <summary>
        '/// Response message received from the device
        '/// </summary>
        Friend Response As CMessage

        Friend _ForceToComModuleAtSpecifiedNetAddress As Boolean
        Friend _TimeoutOverride As UInt16

        ''' <summary>
        ''' Pack must rebuild Command from the Cmd_ fields, and Parse must read Response into the
        ''' Rsp_ fields.
        ''' </summary>
        Friend MustOverride Sub Pack()
        Friend MustOverride Sub Parse()

#End Region

    End Class

End Namespace
