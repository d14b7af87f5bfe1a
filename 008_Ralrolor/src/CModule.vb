' Represents one addressable module on a device and turns each property read or write into one or
' more MSP command transactions through the owning device's Communicator. Public members take the
' communicator's lock and call the Friend EX* helpers. Each helper builds a command object,
' addresses it with Address, calls Transact, and throws when the general or individual status is
' not GOOD. Writes that change only part of a device record (tag, clock, filter, fixed address)
' first read the whole record, then write it back with one field replaced. RefreshCachedData fills
' the cached class and type that CompareTo, USBIsolation and EXSetZot read without contacting the
' module.
Imports System.Runtime.InteropServices
Imports Ralrolor.Threading
''' <summary>
''' ClassInterfaceType.None means COM generates no class interface, so COM clients reach these
''' members only through IModule and the other implemented interfaces.
''' </summary>
<ComVisible(True), _
ClassInterface(ClassInterfaceType.None)> _
Public Class CModule
    Implements IModule
    Implements IComparable

    Public Const ClassId As String = "87C5DBB7-080F-4cd1-A9D4-10D422BE1C54"
    Public Const InterfaceId As String = "E991B90F-D737-49d3-BE27-EDF4FE1FD383"
    Public Const EventsId As String = "28240CEA-1F59-4533-B860-C279C269BD0A"

#Region "Internal Fields"
    ''' <summary>
    ''' The owning device. Address reads its _NetworkAddress, and the NetworkAddr setter rewrites it
    ''' and walks its Modules collection, so the owner and this module must agree on the network
    ''' byte.
    ''' </summary>
    Friend _ParentDevice As CDevice
    ''' <summary>
    ''' Copied from the owner once in the constructor. Every transaction and every lock in this
    ''' class goes through this reference rather than through _ParentDevice at call time.
    ''' </summary>
    Friend _ParentCommunicator As Communicator

    ''' <summary>
    ''' Supplies the bridge and module bytes used to build Address. Its NetworkAddress is kept in
    ''' step by the NetworkAddr accessors, but Address takes the network part from the parent device
    ''' instead.
    ''' </summary>
    Friend _Address As MSP.CAddress
    Friend _TempAddress As MSP.CAddress

    ''' <summary>
    ''' The string and enum fields below are last-read caches. Most getters overwrite them on every
    ''' read, and the setters update them only after the module reports success.
    ''' </summary>
    Friend _Name As String
    Friend _ModuleSN As String
    Friend _ModuleClass As EModuleClass
    Friend _ModuleType As EModuleType
    Friend _Description As String
    Friend _TagName As String
    Friend _AssetNumber As String

    ''' <summary>
    ''' Nothing after Init. SelectSensors and both SSensor overloads iterate it directly and throw
    ''' if it has not been filled, which happens outside this class after FindSensors.
    ''' </summary>
    Friend _Sensors() As CSensor
#End Region

#Region "Parameterless Construction Disallowed"

    ''' <summary>
    ''' Throws unconditionally, so no instance can exist without an owner and a communicator.
    ''' </summary>
    Public Sub New()
        Throw New Exception("Parameterless construction not allowed.  An Owner must be defined.  Use CModule.New(Owner) instead.")
    End Sub

    ''' <summary>
    ''' Also throws unconditionally. Callers share one CModule instance per physical module instead
    ''' of copying it.
    ''' </summary>
    Public Sub New(ByVal CopyFrom As CModule)
        Throw New Exception("Copy construction not allowed.  Use a reference to the original CModule instance instead.")
    End Sub

#End Region

#Region "Construction & Initialization"

    ''' <summary>
    ''' Rejects a null owner before any field is touched. The communicator is then taken from the
    ''' owner, so the owner's _ParentCommunicator must already be set when modules are created.
    ''' </summary>
    Public Sub New(ByVal Owner As CDevice)
        If Owner Is Nothing Then Throw New Exception("An existing, non-null Owner must be provided")
        _ParentDevice = Owner
        _ParentCommunicator = _ParentDevice._ParentCommunicator

        Init()
    End Sub

    ''' <summary>
    ''' Resets every cache to empty or UNKNOWN. Because _ModuleClass and _ModuleType start as
    ''' UNKNOWN, USBIsolation throws and EXSetZot takes the per-channel path until RefreshCachedData
    ''' or the ModuleClass/ModuleType getters have run.
    ''' </summary>
    Private Sub Init()
        _Name = ""
        _ModuleSN = ""
        _ModuleClass = EModuleClass.UNKNOWN
        _ModuleType = EModuleType.UNKNOWN
        _Description = ""
        _TagName = ""
        _AssetNumber = ""
        _Sensors = Nothing
        _Address = New MSP.CAddress
        ' All three address bytes start at &HF0. If the parent's network address is 1, Address
        ' reads "1.240.240" until the module address is set elsewhere.
        _Address.NetworkAddress = &HF0
        _Address.BridgeAddress = &HF0
        _Address.ModuleAddress = &HF0
    End Sub

    ''' <summary>
    ''' Returns False for every argument, including the instance itself, so Equals-based lookups
    ''' such as IndexOf or Contains on a collection never find a module. Identity checks with Is are
    ''' unaffected.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Uses the dotted Address string, so the text depends on the parent's current network address.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
        Return Address
    End Function
#End Region

#Region "Public Properties"

    Public ReadOnly Property Address() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements IModule.Address
        Get
            ' Bytes are concatenated as decimal text. For a parent network address of 1, bridge
            ' &HF0 and module &H10, the result is "1.240.16". This string is the destination of
            ' every command this class sends.
            Return _ParentDevice._NetworkAddress & "." & _Address.BridgeAddress & "." & _Address.ModuleAddress
        End Get
    End Property

    Public Property Name() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements IModule.Name
        Get
            ' The getter holds the lock and then calls EXGetName, which takes the same lock again.
            ' This nesting, used throughout the class, depends on the lock letting the holding
            ' thread re-enter.
            Using _ParentCommunicator.commuLock.Lock
                _Name = EXGetName(EXGetSetNameOp.Modu)
                Return _Name
            End Using
        End Get
        Set(ByVal value As String)
            ' The cache is assigned only after EXSetName returns. A failed write throws first and
            ' leaves the old _Name in place.
            Using _ParentCommunicator.commuLock.Lock
                EXSetName(EXGetSetNameOp.Modu, value)
                _Name = value
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Returns the four characters stored at EE address &amp;H62; see EXGetProductID.
    ''' </summary>
    Friend ReadOnly Property ProductID() As <MarshalAs(UnmanagedType.AnsiBStr)> String
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetProductID()
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Sends a soft reset and checks both status levels. It then tells the module to go offline
    ''' until its next reset or power cycle, all under one lock so no other command can reach the
    ''' module in between.
    ''' </summary>
    <ComVisible(True)> _
    Public Sub Reset() Implements IModule.Reset
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_RESET
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_Operation = MSP.CMD_RESET.EResetOperation.RESET_SOFT
            ' Overrides the default reply timeout for this command only, giving the module 12000
            ' more time than an ordinary transaction to answer the reset.
            cmd.TimeoutOverride = 12000

            _ParentCommunicator.Transact(cmd, 5)

            ' A failed reset throws here, so the offline command below is sent only after a
            ' GOOD/GOOD reply.
            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If Not cmd.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If

            ' Only the module at address &H10 gets a 900 pause before the next command. Other
            ' addresses go straight on.
            If Me._Address.ModuleAddress = &H10 Then
                _ParentCommunicator.Wait(900)
            End If

            Dim sup As New MSP.CMD_GET_SET_COMM
            sup.Cmd_DestAddress = Me.Address
            sup.Cmd_Operation = MSP.CMD_GET_SET_COMM.EGetSetCommOperation.SET_OFFLINE_MODE
            sup.Cmd_OfflineMode = CModule.EOfflineMode.OFFLINE_RESET_OR_PWRCYCLE
            ' This flag asks the communicator not to expect a reply to the offline command, and
            ' none of the sup status fields are examined afterwards.
            sup._Cmd_SuppressResponseToAvoidCrashingControlModule = True
            _ParentCommunicator.Transact(sup, 10)
            sup = Nothing
        End Using
    End Sub

    ''' <summary>
    ''' Each of these info getters performs its own MAIN_SUMMARY transaction. Reading RunningCode,
    ''' ModuleSN and ModuleClass one after another costs three round trips, each returning the whole
    ''' summary.
    ''' </summary>
    Public ReadOnly Property RunningCode() As ERunningCode Implements IModule.RunningCode
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetInfoMain(EXGetInfoMainOp.RunningCode)
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Unlike HardwareRev or FirmwareRev, this getter and the class and type getters also refresh
    ''' their caches. CompareTo and EXSetZot read those caches.
    ''' </summary>
    Public ReadOnly Property ModuleSN() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements IModule.ModuleSN
        Get
            Using _ParentCommunicator.commuLock.Lock
                _ModuleSN = EXGetInfoMain(EXGetInfoMainOp.ModuleSN)
                Return _ModuleSN
            End Using
        End Get
    End Property

    Public ReadOnly Property ModuleClass() As EModuleClass Implements IModule.ModuleClass
        Get
            Using _ParentCommunicator.commuLock.Lock
                _ModuleClass = EXGetInfoMain(EXGetInfoMainOp.ModuleClass)
                Return _ModuleClass
            End Using
        End Get
    End Property

    Public ReadOnly Property ModuleType() As EModuleType Implements IModule.ModuleType
        Get
            Using _ParentCommunicator.commuLock.Lock
                _ModuleType = EXGetInfoMain(EXGetInfoMainOp.ModuleType)
                Return _ModuleType
            End Using
        End Get
    End Property


    ''' <summary>
    ''' EXGetInfoMain returns Object. The value is narrowed to Byte here by late-bound conversion,
    ''' which throws if the response field does not fit.
    ''' </summary>
    Public ReadOnly Property HardwareRev() As Byte Implements IModule.HardwareRev
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetInfoMain(EXGetInfoMainOp.HardwareRev)
            End Using
        End Get
    End Property

    Public ReadOnly Property MemMapRev() As Byte Implements IModule.MemMapRev
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetInfoMain(EXGetInfoMainOp.MemMapRev)
            End Using
        End Get
    End Property

    Public ReadOnly Property FirmwareRev() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements IModule.FirmwareRev
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetInfoMain(EXGetInfoMainOp.FirmwareRev)
            End Using
        End Get
    End Property

    Public ReadOnly Property AuthorizedMode() As Byte Implements IModule.AuthorizedMode
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetInfoMain(EXGetInfoMainOp.AuthorizedMode)
            End Using
        End Get
    End Property

    Public ReadOnly Property BSLRevision() As Int32 Implements IModule.BSLRevision
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetInfoMain(EXGetInfoMainOp.BSLRevision)
            End Using
        End Get
    End Property


    ''' <summary>
    ''' The setter does not touch _Description directly. EXSetInfoDesc assigns it only when both
    ''' statuses are GOOD.
    ''' </summary>
    Public Property Description() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements IModule.Description
        Get
            Using _ParentCommunicator.commuLock.Lock
                _Description = EXGetInfoDesc()
                Return _Description
            End Using
        End Get
        Set(ByVal value As String)
            Using _ParentCommunicator.commuLock.Lock
                EXSetInfoDesc(value)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Tag name and asset number share one record on the module. Setting either one costs a read
    ''' and a write transaction; see EXSetInfoTag.
    ''' </summary>
    Public Property TagName() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements IModule.TagName
        Get
            Using _ParentCommunicator.commuLock.Lock
                _TagName = EXGetInfoTag(EXGetSetInfoTagOp.TagName)
                Return _TagName
            End Using
        End Get
        Set(ByVal value As String)
            Using _ParentCommunicator.commuLock.Lock
                EXSetInfoTag(EXGetSetInfoTagOp.TagName, value)
            End Using
        End Set
    End Property

    Public Property AssetNumber() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements IModule.AssetNumber
        Get
            Using _ParentCommunicator.commuLock.Lock
                _AssetNumber = EXGetInfoTag(EXGetSetInfoTagOp.AssetNumber)
                Return _AssetNumber
            End Using
        End Get
        Set(ByVal value As String)
            Using _ParentCommunicator.commuLock.Lock
                EXSetInfoTag(EXGetSetInfoTagOp.AssetNumber, value)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Reads the mode with a GET_MODE transaction. SimValue performs a separate identical
    ''' transaction, so the two values can come from different moments.
    ''' </summary>
    Public ReadOnly Property Mode() As EMeasSimMode Implements IModule.Mode
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetSim(EXGetSimOp.Mode)
            End Using
        End Get
    End Property


    Public ReadOnly Property SimValue() As Single Implements IModule.SimValue
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetSim(EXGetSimOp.Value)
            End Using
        End Get
    End Property

    ''' <summary>
    ''' For EVI_CURRENT_MEAS and EVI_VOLT_MEAS the caller's Units and SimValue are replaced with
    ''' PRESSURE_PSI and 0 before sending, since a measurement mode ignores them. Every other mode,
    ''' including EVI_CURRENT_SIM_MEAS, passes the caller's values through unchanged.
    ''' </summary>
    Public Sub SetMode(ByVal Mode As EMeasSimMode, ByVal Units As CSensor.EUnits, ByVal SimValue As Single) Implements IModule.SetMode
        Using _ParentCommunicator.commuLock.Lock
            If (Mode = EMeasSimMode.EVI_CURRENT_MEAS Or Mode = EMeasSimMode.EVI_VOLT_MEAS) Then
                Units = CSensor.EUnits.PRESSURE_PSI
                SimValue = 0
            End If

            EXSetSim(Mode, Units, SimValue)
        End Using
    End Sub

    ''' <summary>
    ''' Accepts only EVI_CURRENT_MEAS, EVI_VOLT_MEAS and EVI_CURRENT_SIM_MEAS. Any other mode throws
    ''' before a command is sent. Accepted modes are sent with PRESSURE_PSI and 0 as fixed units and
    ''' value.
    ''' </summary>
    Public Sub SetMode(ByVal Mode As EMeasSimMode) Implements IModule.SetMode
        Using _ParentCommunicator.commuLock.Lock
            If Not (Mode = EMeasSimMode.EVI_CURRENT_MEAS Or Mode = EMeasSimMode.EVI_VOLT_MEAS Or Mode = EMeasSimMode.EVI_CURRENT_SIM_MEAS) Then
                Throw New Exception("Units and SimValue are required for all simulation modes")
            End If
            EXSetSim(Mode, CSensor.EUnits.PRESSURE_PSI, 0)
        End Using
    End Sub

    ''' <summary>
    ''' Read-only. EXSetClock also rejects ClockDateTime, so there is no path to write the full date
    ''' and time in one call.
    ''' </summary>
    Public ReadOnly Property ClockDateTime() As System.DateTime Implements IModule.ClockDateTime
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetClock(EXGetSetClockOp.ClockDateTime)
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Each clock setter changes one field. EXSetClock reads all six fields and writes them back
    ''' with this one replaced. Setting ClockDay to 5 on a clock reading MAR 31 2020 12:00:00 sends
    ''' MAR 5 2020 12:00:00.
    ''' </summary>
    Public Property ClockDay() As Byte Implements IModule.ClockDay
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetClock(EXGetSetClockOp.ClockDay)
            End Using
        End Get
        Set(ByVal value As Byte)
            Using _ParentCommunicator.commuLock.Lock
                EXSetClock(EXGetSetClockOp.ClockDay, value)
            End Using
        End Set
    End Property

    Public Property ClockHour() As Byte Implements IModule.ClockHour
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetClock(EXGetSetClockOp.ClockHour)
            End Using
        End Get
        Set(ByVal value As Byte)
            Using _ParentCommunicator.commuLock.Lock
                EXSetClock(EXGetSetClockOp.ClockHour, value)
            End Using
        End Set
    End Property

    Public Property ClockMinute() As Byte Implements IModule.ClockMinute
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetClock(EXGetSetClockOp.ClockMinute)
            End Using
        End Get
        Set(ByVal value As Byte)
            Using _ParentCommunicator.commuLock.Lock
                EXSetClock(EXGetSetClockOp.ClockMinute, value)
            End Using
        End Set
    End Property

    Public Property ClockMonth() As EClockMonth Implements IModule.ClockMonth
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetClock(EXGetSetClockOp.ClockMonth)
            End Using
        End Get
        Set(ByVal value As EClockMonth)
            Using _ParentCommunicator.commuLock.Lock
                EXSetClock(EXGetSetClockOp.ClockMonth, value)
            End Using
        End Set
    End Property

    Public Property ClockSecond() As Byte Implements IModule.ClockSecond
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetClock(EXGetSetClockOp.ClockSecond)
            End Using
        End Get
        Set(ByVal value As Byte)
            Using _ParentCommunicator.commuLock.Lock
                EXSetClock(EXGetSetClockOp.ClockSecond, value)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' The year is carried as a full Integer rather than a Byte, so values such as 2020 pass
    ''' through the Object parameter of EXSetClock unchanged.
    ''' </summary>
    Public Property ClockYear() As Integer Implements IModule.ClockYear
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetClock(EXGetSetClockOp.ClockYear)
            End Using
        End Get
        Set(ByVal value As Integer)
            Using _ParentCommunicator.commuLock.Lock
                EXSetClock(EXGetSetClockOp.ClockYear, value)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' The baud rate is exchanged as the EBaudrate code, not a bit rate. For example, baud9600 is
    ''' sent as &amp;H4. EXGetCom and EXSetCom check only the general status for this command
    ''' family.
    ''' </summary>
    Public Property Baudrate() As EBaudrate Implements IModule.Baudrate
        Get
            Using _ParentCommunicator.commuLock.Lock
                Return EXGetCom(EXGetSetComOp.Baud)
            End Using
        End Get
        Set(ByVal value As EBaudrate)
            Using _ParentCommunicator.commuLock.Lock
                EXSetCom(EXGetSetComOp.Baud, value)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Any mode other than ONLINE counts as offline, so both OFFLINE_FIXED_TIME and
    ''' OFFLINE_RESET_OR_PWRCYCLE return True.
    ''' </summary>
    Public ReadOnly Property IsOffline() As Boolean Implements IModule.IsOffline
        Get
            Using _ParentCommunicator.commuLock.Lock
                Dim off As EOfflineMode = EXGetCom(EXGetSetComOp.Offline)
                If off = EOfflineMode.ONLINE Then
                    Return False
                Else
                    Return True
                End If

            End Using
        End Get
    End Property

    ''' <summary>
    ''' A Time of 0, the default, selects OFFLINE_RESET_OR_PWRCYCLE and sends no time. Any value
    ''' from 1 to 255 selects OFFLINE_FIXED_TIME, and EXSetCom forwards it as Cmd_OfflineTime.
    ''' </summary>
    <ComVisible(True)> _
    Public Sub GoOffline(Optional ByVal Time As Byte = 0) Implements IModule.GoOffline
        Using _ParentCommunicator.commuLock.Lock
            If Time = 0 Then
                EXSetCom(EXGetSetComOp.Offline, EOfflineMode.OFFLINE_RESET_OR_PWRCYCLE)
            Else
                EXSetCom(EXGetSetComOp.Offline, EOfflineMode.OFFLINE_FIXED_TIME, Time)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Calls EXSetCom directly. The lock is taken inside EXSetCom rather than here.
    ''' </summary>
    <ComVisible(True)> _
    Public Sub GoOnline() Implements IModule.GoOnline
        EXSetCom(EXGetSetComOp.Offline, EOfflineMode.ONLINE)
    End Sub

    ''' <summary>
    ''' The getter reads the module's fixed address and refreshes only this module's cached network
    ''' byte. The parent's _NetworkAddress, which Address actually uses, is not updated by a read.
    ''' </summary>
    Public Property NetworkAddr() As Byte Implements IModule.NetworkAddr
        Get
            Using _ParentCommunicator.commuLock.Lock
                Dim val As Byte = EXGetAdd(EXGetSetAddOp.NetworkAddr)
                _Address.NetworkAddress = val
                Return val
            End Using
        End Get
        Set(ByVal value As Byte)
            ' The order matters. The module is reprogrammed first, and only if that succeeds are
            ' this module, the parent device and every module in the parent's Modules collection
            ' given the new network byte. All later Address strings on the device therefore target
            ' the new network.
            Using _ParentCommunicator.commuLock.Lock
                EXSetAdd(EXGetSetAddOp.NetworkAddr, value)
                _Address.NetworkAddress = value
                _ParentDevice._NetworkAddress = value
                Dim Modu As CModule
                For Each Modu In _ParentDevice.Modules
                    Modu._Address.NetworkAddress = value
                Next
            End Using
        End Set
    End Property

    ''' <summary>
    ''' The setter updates only this module's cached module byte after the device accepts the
    ''' change. Later commands from this instance go to the new address immediately, because Address
    ''' reads _Address.ModuleAddress.
    ''' </summary>
    Public Property ModuleAddr() As Byte Implements IModule.ModuleAddr
        Get
            Using _ParentCommunicator.commuLock.Lock
                Dim val As Byte = EXGetAdd(EXGetSetAddOp.ModuleAddr)
                _Address.ModuleAddress = val
                Return val
            End Using
        End Get
        Set(ByVal value As Byte)
            Using _ParentCommunicator.commuLock.Lock
                EXSetAdd(EXGetSetAddOp.ModuleAddr, value)
                _Address.ModuleAddress = value
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Sends a hardware-setup command that switches between MUX_MCH, when Enable is True, and
    ''' RS485_DRIVER_ON, when it is False. It uses the cached class and type, so RefreshCachedData
    ''' or the ModuleClass and ModuleType getters must have run first.
    ''' </summary>
    <ComVisible(True)> _
    Public Sub USBIsolation(ByVal Enable As Boolean) Implements IModule.USBIsolation
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_MODULE_SETUP
            ' EModuleType values overlap: MEAS_EVI and COMM_USB20 are both &H1. This test
            ' therefore passes for a COMMUNICATIONS_BRIDGE module whose type byte is 1 and throws
            ' for every other class or type, including the UNKNOWN defaults.
            If Not (_ModuleClass = CModule.EModuleClass.COMMUNICATIONS_BRIDGE) Or _
               Not (_ModuleType = CModule.EModuleType.MEAS_EVI) Then _
            Throw New Exception("USBIsolation is only supported by COMM_USB modules")
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_Operation = MSP.CMD_MODULE_SETUP.EModuleSetupOperation.MODSETUP_HW_SETUP
            cmd.Cmd_ModuleClass = CModule.EModuleClass.COMMUNICATIONS_BRIDGE
            cmd.Cmd_ModuleType = CModule.EModuleType.MEAS_EVI

            If Enable Then
                cmd.Cmd_Action = MSP.CMD_MODULE_SETUP.EModuleSetupAction.MUX_MCH
            Else
                cmd.Cmd_Action = MSP.CMD_MODULE_SETUP.EModuleSetupAction.RS485_DRIVER_ON
            End If

            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If Not cmd.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then _
                Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Rsp_StatusIndividual.ToString & ".")
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns the module's own array reference without copying it. The result is Nothing until
    ''' sensors have been found.
    ''' </summary>
    <ComVisible(True)> _
    Public ReadOnly Property Sensors() As CSensor() Implements IModule.Sensors
        Get
            Return _Sensors
        End Get
    End Property

    ''' <summary>
    ''' Returns the same array as Sensors, through a method instead of a property.
    ''' </summary>
    <ComVisible(True)> _
    Public Function iopGetSensors() As CSensor() Implements IModule.iopGetSensors
        Return Sensors
    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Delegates discovery to the communicator, passing this module so the communicator can address
    ''' it.
    ''' </summary>
    <ComVisible(True)> _
    Public Sub FindSensors() Implements IModule.FindSensors
        _ParentCommunicator.FindSensors(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Refreshes the caches in sequence under one lock. First comes the main summary (serial,
    ''' class, type), then the description, then tag name and asset number, then the name. A bad
    ''' status on the summary throws before anything else is read.
    ''' </summary>
    Friend Sub RefreshCachedData()
        Using _ParentCommunicator.commuLock.Lock()
            Dim cmd As New MSP.CMD_GET_SET_INFO
            cmd = New MSP.CMD_GET_SET_INFO
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_InfoType = MSP.CMD_GET_SET_INFO.EInfoType.MAIN_SUMMARY
            cmd.Cmd_Operation = MSP.CMD_GET_SET_INFO.EGetSetInfoOperation.GET_INFO

            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If cmd.Info_MainSummary.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    _ModuleSN = cmd.Info_MainSummary.Rsp_ModuleSN
                    _ModuleClass = cmd.Info_MainSummary.Rsp_ModuleClass
                    _ModuleType = cmd.Info_MainSummary.Rsp_ModuleType
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Info_MainSummary.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If

            ' Reading the Description and Name properties stores their results in _Description and
            ' _Name. Any exception from these two reads is swallowed, so a module that cannot
            ' answer them still completes the refresh.
            Dim s As String
            Try
                s = Description
            Catch ex As Exception
            End Try

            cmd = New MSP.CMD_GET_SET_INFO
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_InfoType = MSP.CMD_GET_SET_INFO.EInfoType.USER_PRODUCT_TAG_NAME
            cmd.Cmd_Operation = MSP.CMD_GET_SET_INFO.EGetSetInfoOperation.GET_INFO

            _ParentCommunicator.Transact(cmd, 5)

            ' A bad individual status or any other general status still throws. This leaves the
            ' summary caches set but the tag and asset caches unchanged.
            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If cmd.Info_UserProductTagName.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    _TagName = cmd.Info_UserProductTagName.Rsp_TagName
                    _AssetNumber = cmd.Info_UserProductTagName.Rsp_AssetNumber
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Info_UserProductTagName.Rsp_StatusIndividual.ToString & ".")
                End If
            ElseIf cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.CMD1_UNSUP_OR_INVLD _
                Or cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.CMD2_UNSUP_OR_INVLD _
                Or cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.CMD3_UNSUP_OR_INVLD Then
                ' Ignore unsupported in bootloader module info functions
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If

            Try
                s = Name
            Catch ex As Exception

            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Matches by substring on either the sensor name or its serial, using case-sensitive
    ''' String.Contains. An empty SearchString matches every sensor. The matches are then sorted
    ''' with Array.Sort using CSensor's default comparison.
    ''' </summary>
    <ComVisible(True)> _
    Public Function SelectSensors(ByVal SearchString As String) As CSensor() Implements IModule.SelectSensors
        Dim ar As New ArrayList
        Dim s As CSensor

        For Each s In _Sensors
            If s._Name.Contains(SearchString) Or s._SensorSN.Contains(SearchString) Then
                ar.Add(s)
            End If
        Next
        ' Assigning to the function name sets the return value, and Array.Sort then reorders that
        ' array in place before it is returned.
        SelectSensors = CType(ar.ToArray(GetType(CSensor)), CSensor())
        Array.Sort(SelectSensors)

    End Function

    ''' <summary>
    ''' Returns the first sensor whose name equals Name exactly, or Nothing when none match.
    ''' </summary>
    <ComVisible(True)> _
    Public Function SSensor(ByVal Name As String) As CSensor Implements IModule.SSensor
        For Each s As CSensor In _Sensors
            If s._Name = Name Then
                Return s
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first sensor on the given channel, or Nothing. If two sensors share a channel,
    ''' the one earlier in _Sensors wins.
    ''' </summary>
    <ComVisible(True)> _
    Public Function SSensor(ByVal Channel As CSensor.ECMSChannel) As CSensor Implements IModule.SSensor

        For Each s As CSensor In _Sensors
            If s._CMSChannel = Channel Then
                Return s
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Orders modules by cached class, then cached type, then the Address string. The argument must
    ''' be a CModule: another type throws InvalidCastException at CType, and Nothing throws when its
    ''' class is read.
    ''' </summary>
    <ComVisible(True)> _
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim m As CModule = CType(obj, CModule)
        Dim result As Integer = 0

        result = Me._ModuleClass.CompareTo(m._ModuleClass)
        If result = 0 Then result = Me._ModuleType.CompareTo(m._ModuleType)
        ' This is a string comparison, not a numeric one. "1.240.16" sorts before "1.240.9"
        ' because the character "1" precedes "9".
        If result = 0 Then result = Me.Address.CompareTo(m.Address)

        Return result
    End Function

#Region "Module Enums"

    Public Enum EMemoryType
        RAM = &H1
        FLASH = &H2
        SD = &H3
        EE00_MAIN = &H10
        EE01_SENSOR1 = &H11
        EE02_SENSOR2 = &H12
        EE03_ANALOG = &H13
        EE04 = &H14
        EE05 = &H15
        EE06 = &H16
        EE07 = &H17
    End Enum

    ''' <summary>
    ''' UNKNOWN is the value Init assigns before the module has been queried.
    ''' </summary>
    Public Enum EModuleClass
        UNKNOWN = &HFF
        MEASUREMENT_SIMULATION = &H0
        COMMUNICATIONS_BRIDGE = &H1
        REPOSITORY_DATA_LOGGING = &H2
        CONTROL_USER_INTERFACE = &H3
        POWER_SUPPLY = &H4
    End Enum

    ''' <summary>
    ''' Type values are only meaningful within a class, so several names share a value. MEAS_EPI,
    ''' COMM_RS232_RS485, DATA_REPOSITORY, UI_M4XX_CONTROL and POWER_M4XX are all &amp;H0. ToString
    ''' on such a value yields only one of the names.
    ''' </summary>
    Public Enum EModuleType
        UNKNOWN = &HFF

        MEAS_EPI = &H0
        MEAS_EVI = &H1
        MEAS_EIO = &H2
        MEAS_EAO = &H3
        MEAS_ERI = &H4

        COMM_RS232_RS485 = &H0
        COMM_USB20 = &H1

        DATA_REPOSITORY = &H0

        UI_M4XX_CONTROL = &H0
        UI_M4XX_GRAPHICS = &H1

        POWER_M4XX = &H0
        POWER_VMA = &H1
    End Enum

    Public Enum ERunningCode
        BOOTLOADER = 66
        RAMFLASH = 82
        FIRMWARE = 70
    End Enum

#End Region

#Region "Main Fields"

    ''' <summary>
    ''' Each member selects one 32-byte name slot in the EE00_MAIN block. The order here matches the
    ''' address order used by EXGetName and EXSetName.
    ''' </summary>
    Friend Enum EXGetSetNameOp
        Device
        Modu
        Sensor1
        Sensor2
        Sensor3
        Sensor4
    End Enum

    ''' <summary>
    ''' Reads a 32-byte name slot from EEPROM block EE00_MAIN and converts it to a string with
    ''' Communicator.ToAnsiStr.
    ''' </summary>
    Friend Function EXGetName(ByVal Op As EXGetSetNameOp) As String
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_GET_SET_EE
            cmd.Cmd_DataLength = &H20
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE00_MAIN
            cmd.Cmd_Operation = MSP.CMD_GET_SET_EE.EGetSetEEOperation.READ_EE
            ' Slots are &H20 bytes apart starting at &H100, matching the &H20 data length.
            ' Sensor3, the fifth slot, is therefore &H100 + 4 × &H20 = &H180.
            Select Case Op
                Case EXGetSetNameOp.Device
                    cmd.Cmd_EEAddress = &H100
                Case EXGetSetNameOp.Modu
                    cmd.Cmd_EEAddress = &H120
                Case EXGetSetNameOp.Sensor1
                    cmd.Cmd_EEAddress = &H140
                Case EXGetSetNameOp.Sensor2
                    cmd.Cmd_EEAddress = &H160
                Case EXGetSetNameOp.Sensor3
                    cmd.Cmd_EEAddress = &H180
                Case EXGetSetNameOp.Sensor4
                    cmd.Cmd_EEAddress = &H1A0
            End Select


            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If cmd.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    Return Communicator.ToAnsiStr(cmd.Rsp_EEData, 0, &H20)
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Function

    ''' <summary>
    ''' Writes a name into the same slot layout that EXGetName reads. Communicator.ToAnsiBytes sizes
    ''' the value to the fixed &amp;H20-byte length so the write fills exactly one slot.
    ''' </summary>
    Friend Sub EXSetName(ByVal Op As EXGetSetNameOp, ByVal value As String)
        Using _ParentCommunicator.commuLock.Lock
            Dim dat(-1) As Byte
            dat = Communicator.ToAnsiBytes(value, &H20)

            Dim cmd As New MSP.CMD_GET_SET_EE
            cmd.Cmd_DataLength = &H20
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE00_MAIN
            cmd.Cmd_Operation = MSP.CMD_GET_SET_EE.EGetSetEEOperation.WRITE_EE
            cmd.Cmd_EEData = Communicator.ToAnsiBytes(value, &H20)
            ' This Select has no Case Else. An Op outside the six members leaves Cmd_EEAddress at
            ' the command's default.
            Select Case Op
                Case EXGetSetNameOp.Device
                    cmd.Cmd_EEAddress = &H100
                Case EXGetSetNameOp.Modu
                    cmd.Cmd_EEAddress = &H120
                Case EXGetSetNameOp.Sensor1
                    cmd.Cmd_EEAddress = &H140
                Case EXGetSetNameOp.Sensor2
                    cmd.Cmd_EEAddress = &H160
                Case EXGetSetNameOp.Sensor3
                    cmd.Cmd_EEAddress = &H180
                Case EXGetSetNameOp.Sensor4
                    cmd.Cmd_EEAddress = &H1A0
            End Select

            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If Not cmd.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then _
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Rsp_StatusIndividual.ToString & ".")
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If

        End Using
    End Sub

    ''' <summary>
    ''' Reads 4 bytes at EE address &amp;H62 in EE00_MAIN. Both statuses are checked before the
    ''' bytes are converted, so a failed read throws instead of returning garbage.
    ''' </summary>
    Friend Function EXGetProductID() As String
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_GET_SET_EE
            cmd.Cmd_DataLength = 4
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE00_MAIN
            cmd.Cmd_Operation = MSP.CMD_GET_SET_EE.EGetSetEEOperation.READ_EE
            cmd.Cmd_EEAddress = &H62

            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If Not cmd.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then _
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Rsp_StatusIndividual.ToString & ".")
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
            Return Communicator.ToAnsiStr(cmd.Rsp_EEData, 0, 4)
        End Using
    End Function

#End Region

#Region "Info: Main"

    Friend Enum EXGetInfoMainOp
        RunningCode
        ModuleSN
        ModuleClass
        ModuleType
        HardwareRev
        MemMapRev
        FirmwareRev
        AuthorizedMode
        BSLRevision
    End Enum

    ''' <summary>
    ''' Sends a MAIN_SUMMARY query and returns the single field selected by Op as Object. The
    ''' calling property narrows it by late-bound conversion, so a mismatched field type surfaces as
    ''' a cast error at the caller.
    ''' </summary>
    Friend Function EXGetInfoMain(ByVal Op As EXGetInfoMainOp) As Object
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_GET_SET_INFO
            cmd = New MSP.CMD_GET_SET_INFO
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_InfoType = MSP.CMD_GET_SET_INFO.EInfoType.MAIN_SUMMARY
            cmd.Cmd_Operation = MSP.CMD_GET_SET_INFO.EGetSetInfoOperation.GET_INFO

            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If cmd.Info_MainSummary.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    ' Every member of EXGetInfoMainOp has a case here. Only a good reply reaches
                    ' this Select.
                    Select Case Op
                        Case EXGetInfoMainOp.AuthorizedMode
                            Return cmd.Info_MainSummary.Rsp_AuthorizedMode
                        Case EXGetInfoMainOp.BSLRevision
                            Return cmd.Info_MainSummary.Rsp_BSLRevision
                        Case EXGetInfoMainOp.FirmwareRev
                            Return cmd.Info_MainSummary.Rsp_FirmwareRev
                        Case EXGetInfoMainOp.HardwareRev
                            Return cmd.Info_MainSummary.Rsp_HardwareRev
                        Case EXGetInfoMainOp.MemMapRev
                            Return cmd.Info_MainSummary.Rsp_MemMapRev
                        Case EXGetInfoMainOp.ModuleClass
                            Return cmd.Info_MainSummary.Rsp_ModuleClass
                        Case EXGetInfoMainOp.ModuleSN
                            Return cmd.Info_MainSummary.Rsp_ModuleSN
                        Case EXGetInfoMainOp.ModuleType
                            Return cmd.Info_MainSummary.Rsp_ModuleType
                        Case EXGetInfoMainOp.RunningCode
                            Return cmd.Info_MainSummary.Rsp_RunningCode

                    End Select
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Info_MainSummary.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Function

#End Region

#Region "Info: Module"


    Friend Enum EXGetInfoModuleOp
        StackSN
        FirmwareSuiteRev
        ProductName
    End Enum

    ''' <summary>
    ''' Fetches the basic module summary. SENSOR_NOT_ACTIVE is accepted as an individual status
    ''' along with GOOD, so this query still succeeds on a module whose sensor is inactive.
    ''' </summary>
    Friend Function EXGetInfoModule(ByVal Op As EXGetInfoModuleOp) As Object
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_GET_SET_INFO
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_InfoType = MSP.CMD_GET_SET_INFO.EInfoType.MODULE_BASIC_SUMMARY
            cmd.Cmd_Operation = MSP.CMD_GET_SET_INFO.EGetSetInfoOperation.GET_INFO

            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If (cmd.Info_ModuleBasicSummary.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD) Or _
                   (cmd.Info_ModuleBasicSummary.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.SENSOR_NOT_ACTIVE) Then
                    Select Case Op
                        Case EXGetInfoModuleOp.FirmwareSuiteRev
                            Return cmd.Info_ModuleBasicSummary.Rsp_FirmwareSuiteRev
                        Case EXGetInfoModuleOp.ProductName
                            Return cmd.Info_ModuleBasicSummary.Rsp_ProductName
                        Case EXGetInfoModuleOp.StackSN
                            Return cmd.Info_ModuleBasicSummary.Rsp_StackSN

                    End Select
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Info_ModuleBasicSummary.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Function

#End Region

#Region "Info: Description"

    ''' <summary>
    ''' Queries the user description record. The result is returned as Object and is not cached
    ''' here; the Description getter stores it.
    ''' </summary>
    Friend Function EXGetInfoDesc() As Object
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_GET_SET_INFO
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_InfoType = MSP.CMD_GET_SET_INFO.EInfoType.USER_PRODUCT_DESCRIPTION
            cmd.Cmd_Operation = MSP.CMD_GET_SET_INFO.EGetSetInfoOperation.GET_INFO

            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If cmd.Info_UserProductDescription.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    Return cmd.Info_UserProductDescription.Rsp_Description
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Info_UserProductDescription.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using

    End Function

    ''' <summary>
    ''' Writes the description and updates _Description only after a GOOD/GOOD reply. On any failure
    ''' the exception leaves the cache unchanged.
    ''' </summary>
    Friend Sub EXSetInfoDesc(ByVal value As Object)
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_GET_SET_INFO
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_InfoType = MSP.CMD_GET_SET_INFO.EInfoType.USER_PRODUCT_DESCRIPTION
            cmd.Cmd_Operation = MSP.CMD_GET_SET_INFO.EGetSetInfoOperation.SET_INFO

            cmd.Info_UserProductDescription.Cmd_Description = value

            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If cmd.Info_UserProductDescription.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    _Description = value
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Info_UserProductDescription.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Sub

#End Region

#Region "Info: Tag"

    Friend Enum EXGetSetInfoTagOp
        TagName
        AssetNumber
    End Enum

    ''' <summary>
    ''' Reads the shared tag record and returns either the tag name or the asset number. Both come
    ''' back in every reply, and Op only selects which one is returned.
    ''' </summary>
    Friend Function EXGetInfoTag(ByVal Op As EXGetSetInfoTagOp) As Object
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_GET_SET_INFO
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_InfoType = MSP.CMD_GET_SET_INFO.EInfoType.USER_PRODUCT_TAG_NAME
            cmd.Cmd_Operation = MSP.CMD_GET_SET_INFO.EGetSetInfoOperation.GET_INFO

            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If cmd.Info_UserProductTagName.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    Select Case Op
                        Case EXGetSetInfoTagOp.AssetNumber
                            Return cmd.Info_UserProductTagName.Rsp_AssetNumber
                        Case EXGetSetInfoTagOp.TagName
                            Return cmd.Info_UserProductTagName.Rsp_TagName
                    End Select
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Info_UserProductTagName.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using

    End Function

    ''' <summary>
    ''' Performs a read-modify-write on the shared record. It reads the current tag and asset first,
    ''' then writes both with only the selected one replaced, so changing one never blanks the
    ''' other. The lock covers both transactions.
    ''' </summary>
    Friend Sub EXSetInfoTag(ByVal Op As EXGetSetInfoTagOp, ByVal value As Object)
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As MSP.CMD_GET_SET_INFO
            Dim strTag, strAsset As String
            cmd = New MSP.CMD_GET_SET_INFO
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_InfoType = MSP.CMD_GET_SET_INFO.EInfoType.USER_PRODUCT_TAG_NAME
            cmd.Cmd_Operation = MSP.CMD_GET_SET_INFO.EGetSetInfoOperation.GET_INFO

            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If cmd.Info_UserProductTagName.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    strAsset = cmd.Info_UserProductTagName.Rsp_AssetNumber
                    strTag = cmd.Info_UserProductTagName.Rsp_TagName
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Info_UserProductTagName.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If

            cmd = New MSP.CMD_GET_SET_INFO
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_InfoType = MSP.CMD_GET_SET_INFO.EInfoType.USER_PRODUCT_TAG_NAME
            cmd.Cmd_Operation = MSP.CMD_GET_SET_INFO.EGetSetInfoOperation.SET_INFO
            ' If the record holds tag "T1" and asset "A9", setting AssetNumber to "A10" sends tag
            ' "T1" with asset "A10".
            Select Case Op
                Case EXGetSetInfoTagOp.AssetNumber
                    cmd.Info_UserProductTagName.Cmd_TagName = strTag
                    cmd.Info_UserProductTagName.Cmd_AssetNumber = value
                Case EXGetSetInfoTagOp.TagName
                    cmd.Info_UserProductTagName.Cmd_TagName = value
                    cmd.Info_UserProductTagName.Cmd_AssetNumber = strAsset

            End Select
            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If cmd.Info_UserProductTagName.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    ' Only the field that was changed is cached. The other cache keeps whatever
                    ' was last read into it.
                    Select Case Op
                        Case EXGetSetInfoTagOp.AssetNumber
                            _AssetNumber = value
                        Case EXGetSetInfoTagOp.TagName
                            _TagName = value
                    End Select
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Info_UserProductTagName.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Sub

#End Region

#Region "Info: Sensor"

    Friend Enum EXGetInfoSensorOp
        SensorSN
        SensorClass
        SensorType
        NativeUnits
        SplashUnits
        LowerLimit
        UpperLimit
        SplashMaxLOD
        SplashMaxAROD
        SplashMaxRROD
    End Enum

    ''' <summary>
    ''' Queries one channel's sensor summary for the given measurement mode, which defaults to
    ''' EVI_VOLT_MEAS. SensorClass and SensorType are refused with an exception even after a good
    ''' reply.
    ''' </summary>
    Friend Function EXGetInfoSensor(ByVal Op As EXGetInfoSensorOp, ByVal Channel As CSensor.ECMSChannel, Optional ByVal Mode As EMeasSimMode = EMeasSimMode.EVI_VOLT_MEAS) As Object
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_GET_SET_INFO
            cmd = New MSP.CMD_GET_SET_INFO
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_InfoType = MSP.CMD_GET_SET_INFO.EInfoType.SENSOR_SUMMARY
            cmd.Cmd_Operation = MSP.CMD_GET_SET_INFO.EGetSetInfoOperation.GET_INFO
            cmd.Info_SensorSummary.Cmd_CMSChan = Channel
            cmd.Info_SensorSummary.Cmd_Mode = Mode

            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                ' SENSOR_NOT_ACTIVE is tolerated only when the serial number is requested, so a
                ' caller can identify an inactive sensor. For every other Op an inactive sensor
                ' throws.
                If (cmd.Info_SensorSummary.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD) Or _
                   (cmd.Info_SensorSummary.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.SENSOR_NOT_ACTIVE _
                    And Op = EXGetInfoSensorOp.SensorSN) Then
                    Select Case Op
                        Case EXGetInfoSensorOp.LowerLimit
                            Return cmd.Info_SensorSummary.Rsp_LSL
                        Case EXGetInfoSensorOp.NativeUnits
                            Return cmd.Info_SensorSummary.Rsp_NativeUnits
                        Case EXGetInfoSensorOp.SensorClass
                            Throw New Exception("SensorClass OBSOLETED")
                        Case EXGetInfoSensorOp.SensorSN
                            Return cmd.Info_SensorSummary.Rsp_SensorSN
                        Case EXGetInfoSensorOp.SensorType
                            Throw New Exception("SensorType OBSOLETED")
                        Case EXGetInfoSensorOp.SplashUnits
                            Return cmd.Info_SensorSummary.Rsp_SplashUnits
                        Case EXGetInfoSensorOp.UpperLimit
                            Return cmd.Info_SensorSummary.Rsp_USL
                        Case EXGetInfoSensorOp.SplashMaxAROD
                            Return cmd.Info_SensorSummary.Rsp_MaxARoD
                        Case EXGetInfoSensorOp.SplashMaxLOD
                            Return cmd.Info_SensorSummary.Rsp_MaxLoD
                        Case EXGetInfoSensorOp.SplashMaxRROD
                            Return cmd.Info_SensorSummary.Rsp_MaxRRoD
                    End Select
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Info_SensorSummary.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Function

#End Region

#Region "Sim"

    Friend Enum EXGetSimOp
        Mode
        Value
    End Enum

    ''' <summary>
    ''' Mode codes are interpreted per module type, so names overlap. EVI_VOLT_SOURCE,
    ''' EAO_4_WIRE_VOLT and POWER_SUPPLY_HIGH_VOLTAGE_ON are all &amp;H40, and EVI_CURRENT_SINK and
    ''' EAO_4_WIRE_CURRENT_SINK are both &amp;H60.
    ''' </summary>
    Public Enum EMeasSimMode
        EVI_VOLT_MEAS = &H0
        EVI_CURRENT_MEAS = &H10
        EVI_CURRENT_SIM_MEAS = &H20
        EVI_24_VOLT_LOOP = &H30
        EVI_VOLT_SOURCE = &H40
        EVI_CURRENT_SOURCE = &H50
        EVI_CURRENT_SINK = &H60

        EAO_4_WIRE_VOLT = &H40
        EAO_4_WIRE_CURRENT_SINK = &H60
        EAO_2_WIRE_CURRENT_SINK = &H70

        POWER_SUPPLY_HIGH_VOLTAGE_OFF = &H0
        POWER_SUPPLY_HIGH_VOLTAGE_ON = &H40
    End Enum

    ''' <summary>
    ''' Reads the current mode and simulation value in one GET_MODE transaction and returns only the
    ''' one named by Op.
    ''' </summary>
    Friend Function EXGetSim(ByVal Op As EXGetSimOp) As Object
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_MEAS_SIM_MODE
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_Operation = MSP.CMD_MEAS_SIM_MODE.EMeasSimModeOperation.GET_MODE
            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If cmd.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    Select Case Op
                        Case EXGetSimOp.Mode
                            Return cmd.Rsp_Mode
                        Case EXGetSimOp.Value
                            Return cmd.Rsp_SimValue
                    End Select
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Function

    ''' <summary>
    ''' Sends mode, engineering units and simulation value together. The SetMode overloads decide
    ''' what to put in the units and value when the mode does not use them.
    ''' </summary>
    Friend Sub EXSetSim(ByVal Mode As EMeasSimMode, ByVal Units As CSensor.EUnits, ByVal Value As Single)
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_MEAS_SIM_MODE
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_Operation = MSP.CMD_MEAS_SIM_MODE.EMeasSimModeOperation.SET_MODE
            cmd.Cmd_Mode = Mode
            cmd.Cmd_EngUnit = Units
            cmd.Cmd_SimValue = Value

            _ParentCommunicator.Transact(cmd, 5)
            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If Not cmd.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then _
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Rsp_StatusIndividual.ToString & ".")
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Sub


#End Region

#Region "Clock"

    Friend Enum EXGetSetClockOp
        ClockTimeZone
        ClockMonth
        ClockDay
        ClockYear
        ClockHour
        ClockMinute
        ClockSecond
        ClockDayOfWeek
        ClockMode
        ClockUTCOffset
        ClockDateTime
    End Enum

    ''' <summary>
    ''' Months are numbered from 1, matching the raw month the clock command carries, so JAN is 1
    ''' and DEC is 12.
    ''' </summary>
    Public Enum EClockMonth
        JAN = 1
        FEB = 2
        MAR = 3
        APR = 4
        MAY = 5
        JUN = 6
        JUL = 7
        AUG = 8
        SEP = 9
        OCT = 10
        NOV = 11
        DEC = 12
    End Enum

    ''' <summary>
    ''' Reads the real-time clock and returns one field. ClockDayOfWeek, ClockMode, ClockTimeZone
    ''' and ClockUTCOffset have empty cases, so for those the function falls out of the Select and
    ''' returns Nothing.
    ''' </summary>
    Friend Function EXGetClock(ByVal Op As EXGetSetClockOp) As Object
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_GET_SET_RTCLOCK
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_Operation = MSP.CMD_GET_SET_RTCLOCK.EGetSetRTClockOperation.GET_RTCLOCK
            _ParentCommunicator.Transact(cmd, 5)
            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If cmd.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    Select Case Op
                        Case EXGetSetClockOp.ClockDateTime
                            Return cmd.Rsp_DateTime
                        Case EXGetSetClockOp.ClockDay
                            Return cmd.Rsp_Day
                        Case EXGetSetClockOp.ClockDayOfWeek
                        Case EXGetSetClockOp.ClockHour
                            Return cmd.Rsp_Hour
                        Case EXGetSetClockOp.ClockMinute
                            Return cmd.Rsp_Minute
                        Case EXGetSetClockOp.ClockMode
                        Case EXGetSetClockOp.ClockMonth
                            Return cmd.Rsp_Month
                        Case EXGetSetClockOp.ClockSecond
                            Return cmd.Rsp_Second
                        Case EXGetSetClockOp.ClockTimeZone
                        Case EXGetSetClockOp.ClockUTCOffset
                        Case EXGetSetClockOp.ClockYear
                            Return cmd.Rsp_Year
                    End Select
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Function

    ''' <summary>
    ''' Reads all six clock fields first, then sends a SET_RTCLOCK carrying them with the one field
    ''' named by Op replaced. Both transactions run under one lock.
    ''' </summary>
    Friend Sub EXSetClock(ByVal Op As EXGetSetClockOp, ByVal value As Object)
        Dim day, hour, minute, second As Byte
        Dim month As EClockMonth
        Dim year As Integer
        Using _ParentCommunicator.commuLock.Lock


            Dim cmd As New MSP.CMD_GET_SET_RTCLOCK
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_Operation = MSP.CMD_GET_SET_RTCLOCK.EGetSetRTClockOperation.GET_RTCLOCK
            _ParentCommunicator.Transact(cmd, 5)
            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If cmd.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    month = cmd.Rsp_Month
                    day = cmd.Rsp_Day
                    year = cmd.Rsp_Year
                    hour = cmd.Rsp_Hour
                    minute = cmd.Rsp_Minute
                    second = cmd.Rsp_Second
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If

            cmd = New MSP.CMD_GET_SET_RTCLOCK
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_Operation = MSP.CMD_GET_SET_RTCLOCK.EGetSetRTClockOperation.SET_RTCLOCK
            cmd.Cmd_Month = month
            cmd.Cmd_Day = day
            cmd.Cmd_Year = year
            cmd.Cmd_Hour = hour
            cmd.Cmd_Minute = minute
            cmd.Cmd_Second = second

            ' ClockDateTime throws here, after the read but before the write, so the clock is left
            ' unchanged. The ops with empty cases send back the six values just read.
            Select Case Op
                Case EXGetSetClockOp.ClockDateTime
                    Throw New Exception("ClockDateTime is Readonly")
                Case EXGetSetClockOp.ClockDay
                    cmd.Cmd_Day = value
                Case EXGetSetClockOp.ClockDayOfWeek
                Case EXGetSetClockOp.ClockHour
                    cmd.Cmd_Hour = value
                Case EXGetSetClockOp.ClockMinute
                    cmd.Cmd_Minute = value
                Case EXGetSetClockOp.ClockMode
                Case EXGetSetClockOp.ClockMonth
                    cmd.Cmd_Month = value
                Case EXGetSetClockOp.ClockSecond
                    cmd.Cmd_Second = value
                Case EXGetSetClockOp.ClockTimeZone
                Case EXGetSetClockOp.ClockUTCOffset
                Case EXGetSetClockOp.ClockYear
                    cmd.Cmd_Year = value
            End Select
            _ParentCommunicator.Transact(cmd, 5)
            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If Not cmd.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then _
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Rsp_StatusIndividual.ToString & ".")
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Sub


#End Region

#Region "Baud"

    Friend Enum EXGetSetComOp
        Baud
        NetworkAddr
        ModuleAddr
        Offline
    End Enum

    ''' <summary>
    ''' These codes are what travels in the command. baudDefault is &amp;H0, and the named rates run
    ''' from &amp;H4 for 9600 to &amp;H8 for 115200.
    ''' </summary>
    Public Enum EBaudrate
        baudDefault = &H0
        baud9600 = &H4
        baud19200 = &H5
        baud38400 = &H6
        baud57600 = &H7
        baud115200 = &H8
    End Enum

    ''' <summary>
    ''' OFFLINE_FIXED_TIME needs a time from GoOffline. OFFLINE_RESET_OR_PWRCYCLE has no time and
    ''' lasts until the module restarts, which is also what Reset requests after a soft reset.
    ''' </summary>
    Public Enum EOfflineMode
        ONLINE = &H0
        OFFLINE_FIXED_TIME = &H1
        OFFLINE_RESET_OR_PWRCYCLE = &HFF
    End Enum

    ''' <summary>
    ''' Picks the GET operation matching Op and returns the matching response field. Unlike the
    ''' other helpers, it checks only the general status, since this command's individual status is
    ''' never read.
    ''' </summary>
    Friend Function EXGetCom(ByVal Op As EXGetSetComOp) As Object
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_GET_SET_COMM
            cmd.Cmd_DestAddress = Address
            Select Case Op
                Case EXGetSetComOp.Baud
                    cmd.Cmd_Operation = MSP.CMD_GET_SET_COMM.EGetSetCommOperation.GET_BAUDRATE
                Case EXGetSetComOp.ModuleAddr
                    cmd.Cmd_Operation = MSP.CMD_GET_SET_COMM.EGetSetCommOperation.GET_MODULE_ADDR
                Case EXGetSetComOp.NetworkAddr
                    cmd.Cmd_Operation = MSP.CMD_GET_SET_COMM.EGetSetCommOperation.GET_NETWORK_ADDR
                Case EXGetSetComOp.Offline
                    cmd.Cmd_Operation = MSP.CMD_GET_SET_COMM.EGetSetCommOperation.GET_OFFLINE_MODE
            End Select
            _ParentCommunicator.Transact(cmd, 5)
            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                Select Case Op
                    Case EXGetSetComOp.Baud
                        Return cmd.Rsp_Baudrate
                    Case EXGetSetComOp.ModuleAddr
                        Return cmd.Rsp_ModuleAddr
                    Case EXGetSetComOp.NetworkAddr
                        Return cmd.Rsp_NetworkAddr
                    Case EXGetSetComOp.Offline
                        Return cmd.Rsp_OfflineMode
                End Select
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Function

    ''' <summary>
    ''' Sends the SET operation for Op with value as its payload. Only the general status decides
    ''' success. Late binding converts the Object value to each field's type.
    ''' </summary>
    Friend Sub EXSetCom(ByVal Op As EXGetSetComOp, ByVal value As Object, Optional ByVal time As Byte = 0)
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_GET_SET_COMM
            cmd.Cmd_DestAddress = Address
            Select Case Op
                Case EXGetSetComOp.Baud
                    cmd.Cmd_Operation = MSP.CMD_GET_SET_COMM.EGetSetCommOperation.SET_BAUDRATE
                    cmd.Cmd_Baudrate = value
                Case EXGetSetComOp.ModuleAddr
                    cmd.Cmd_Operation = MSP.CMD_GET_SET_COMM.EGetSetCommOperation.SET_MODULE_ADDR
                    cmd.Cmd_ModuleAddr = value
                Case EXGetSetComOp.NetworkAddr
                    cmd.Cmd_Operation = MSP.CMD_GET_SET_COMM.EGetSetCommOperation.SET_NETWORK_ADDR
                    cmd.Cmd_NetworkAddr = value
                Case EXGetSetComOp.Offline
                    cmd.Cmd_Operation = MSP.CMD_GET_SET_COMM.EGetSetCommOperation.SET_OFFLINE_MODE
                    cmd.Cmd_OfflineMode = value
                    ' A time of 0 leaves Cmd_OfflineTime at the command's default. GoOffline
                    ' passes 0 for reset-or-power-cycle mode, so no time is sent with it.
                    If time > 0 Then cmd.Cmd_OfflineTime = time
            End Select
            _ParentCommunicator.Transact(cmd, 5)
            If Not cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD _
            Then Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
        End Using
    End Sub

#End Region

#Region "Add"

    Friend Enum EXGetSetAddOp
        NetworkAddr = &H1
        ModuleAddr = &H2
    End Enum


    ''' <summary>
    ''' Reads the module's fixed address and splits it into its network and module parts by
    ''' assigning it to a CAddress's FullAddress.
    ''' </summary>
    Friend Function EXGetAdd(ByVal Op As EXGetSetAddOp) As Object
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_GET_SET_ADDRESS
            Dim add As New MSP.CAddress
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_Operation = MSP.CMD_GET_SET_ADDRESS.EGetSetAddressOperation.GET_FIXED
            _ParentCommunicator.Transact(cmd, 5)
            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If cmd.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    add.FullAddress = cmd.Rsp_Address
                    Select Case Op
                        Case EXGetSetAddOp.ModuleAddr
                            Return add.ModuleAddress
                        Case EXGetSetAddOp.NetworkAddr
                            Return add.NetworkAddress
                    End Select
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Function

    ''' <summary>
    ''' Reads the current fixed address, then sends SET_USE_FIXED with one part replaced. The
    ''' network and module bytes that are not being changed are copied from the read.
    ''' </summary>
    Friend Sub EXSetAdd(ByVal Op As EXGetSetAddOp, ByVal value As Byte)
        Using _ParentCommunicator.commuLock.Lock
            Dim fix As New MSP.CAddress
            Dim orig As New MSP.CAddress
            Dim cmd As New MSP.CMD_GET_SET_ADDRESS
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_Operation = MSP.CMD_GET_SET_ADDRESS.EGetSetAddressOperation.GET_FIXED
            _ParentCommunicator.Transact(cmd, 5)
            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If cmd.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    orig.FullAddress = cmd.Rsp_Address
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If

            cmd = New MSP.CMD_GET_SET_ADDRESS
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_Operation = MSP.CMD_GET_SET_ADDRESS.EGetSetAddressOperation.SET_USE_FIXED
            ' If the fixed address has network 2 and module 16, setting ModuleAddr to 17 sends
            ' network 2, module 17. The fix object's BridgeAddress is not assigned and keeps
            ' whatever a new CAddress holds.
            Select Case Op
                Case EXGetSetAddOp.ModuleAddr
                    fix.NetworkAddress = orig.NetworkAddress
                    fix.ModuleAddress = value
                Case EXGetSetAddOp.NetworkAddr
                    fix.NetworkAddress = value
                    fix.ModuleAddress = orig.ModuleAddress
            End Select
            cmd.Cmd_NewAddress = fix.FullAddress
            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If Not cmd.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmd.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Sub

#End Region

#Region "Unit"


    Friend Enum EXGetSetUnitOp
        Units
        MaxLOD
        MaxAROD
        MaxRROD
        UnitText
        ConversionCoefficient
    End Enum

    ''' <summary>
    ''' Reads units data for one channel. The Units op asks for the current units. Every other op
    ''' asks for the figures of the unit given in Unit, such as its text or conversion coefficient.
    ''' </summary>
    Friend Function EXGetUnit(ByVal Op As EXGetSetUnitOp, ByVal Channel As CSensor.ECMSChannel, ByVal Unit As CSensor.EUnits) As Object
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_GET_SET_UNITS
            cmd.Cmd_DestAddress = Address
            If Op = EXGetSetUnitOp.Units Then
                cmd.Cmd_Operation = MSP.CMD_GET_SET_UNITS.EGetSetUnitsOperation.GET_CURRENT_UNITS
            Else
                cmd.Cmd_Operation = MSP.CMD_GET_SET_UNITS.EGetSetUnitsOperation.READ_SPECIFIED_UNITS
            End If

            ' chan refers to a sub-object of cmd, so Transact fills chan's response fields as
            ' well. Channel must be one of CHANNEL_1 to CHANNEL_4: any other value leaves chan
            ' Nothing and the next assignment throws.
            Dim chan As MSP.CMD_GET_SET_UNITS_CHAN = Nothing
            Select Case Channel
                Case CSensor.ECMSChannel.CHANNEL_1
                    chan = cmd.Channel1
                Case CSensor.ECMSChannel.CHANNEL_2
                    chan = cmd.Channel2
                Case CSensor.ECMSChannel.CHANNEL_3
                    chan = cmd.Channel3
                Case CSensor.ECMSChannel.CHANNEL_4
                    chan = cmd.Channel4
            End Select

            ' Only the enabled channel is read and checked. Its individual status, not a
            ' command-wide one, decides success.
            chan.Cmd_EnableChannel = True
            chan.Cmd_Units = Unit

            _ParentCommunicator.Transact(cmd, 5)
            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If chan.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    Select Case Op
                        Case EXGetSetUnitOp.ConversionCoefficient
                            Return chan.Rsp_ConversionCoef
                        Case EXGetSetUnitOp.MaxAROD
                            Return chan.Rsp_MaxAROD
                        Case EXGetSetUnitOp.MaxLOD
                            Return chan.Rsp_MaxLOD
                        Case EXGetSetUnitOp.MaxRROD
                            Return chan.Rsp_MaxRROD
                        Case EXGetSetUnitOp.Units
                            Return chan.Rsp_Units
                        Case EXGetSetUnitOp.UnitText
                            Return chan.Rsp_UnitText
                    End Select
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & chan.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Function

    ''' <summary>
    ''' Only units can be written. Any other Op throws before an address or operation is set. The
    ''' new units go to the single enabled channel.
    ''' </summary>
    Friend Sub EXSetUnit(ByVal Op As EXGetSetUnitOp, ByVal Channel As CSensor.ECMSChannel, ByVal value As Object)
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_GET_SET_UNITS
            If Not Op = EXGetSetUnitOp.Units Then _
                Throw New Exception("Set only supported for Units")
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_Operation = MSP.CMD_GET_SET_UNITS.EGetSetUnitsOperation.SET_SPECIFIED_UNITS
            Dim chan As MSP.CMD_GET_SET_UNITS_CHAN = Nothing
            Select Case Channel
                Case CSensor.ECMSChannel.CHANNEL_1
                    chan = cmd.Channel1
                Case CSensor.ECMSChannel.CHANNEL_2
                    chan = cmd.Channel2
                Case CSensor.ECMSChannel.CHANNEL_3
                    chan = cmd.Channel3
                Case CSensor.ECMSChannel.CHANNEL_4
                    chan = cmd.Channel4
            End Select
            chan.Cmd_EnableChannel = True
            chan.Cmd_Units = value

            _ParentCommunicator.Transact(cmd, 5)
            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If Not chan.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then _
                    Throw New Exception("MSP Error, bad StatusIndividual: " & chan.Rsp_StatusIndividual.ToString & ".")
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Sub

#End Region

#Region "Measurement"

    Friend Enum EXGetMeasOp
        Measure
        Percents
        Reset
    End Enum

    ''' <summary>
    ''' Results come back through the ByRef arguments, and only those belonging to Op are written.
    ''' Measure fills the measurement, the two ROD values and the session maximum and minimum.
    ''' Percents fills the two percentages. Reset sends MEASUREMENT_AND_RESET_MAXMIN and writes no
    ''' arguments.
    ''' </summary>
    Friend Sub EXGetMeas(ByVal Op As EXGetMeasOp, ByVal Channel As CSensor.ECMSChannel, _
                ByRef Measurement As Single, ByRef AROD As Short, ByRef RROD As Short, _
                ByRef SessionMaximum As Single, ByRef SessionMinimum As Single, ByRef PercentOfLimits As Single, ByRef PercentOfRange As Single)
        Using _ParentCommunicator.commuLock.Lock
            Dim chan As MSP.CMD_GET_MEAS_CHAN = Nothing
            Dim cmd As New MSP.CMD_GET_MEAS
            cmd.Cmd_DestAddress = Address
            Select Case Op
                Case EXGetMeasOp.Measure
                    cmd.Cmd_Operation = MSP.CMD_GET_MEAS.EGetMeasOperation.MEASUREMENT_AND_GET_MAXMIN
                Case EXGetMeasOp.Percents
                    cmd.Cmd_Operation = MSP.CMD_GET_MEAS.EGetMeasOperation.MEASUREMENT_PERCENTAGES
                Case EXGetMeasOp.Reset
                    cmd.Cmd_Operation = MSP.CMD_GET_MEAS.EGetMeasOperation.MEASUREMENT_AND_RESET_MAXMIN
            End Select

            Select Case Channel
                Case CSensor.ECMSChannel.CHANNEL_1
                    chan = cmd.Channel1
                Case CSensor.ECMSChannel.CHANNEL_2
                    chan = cmd.Channel2
                Case CSensor.ECMSChannel.CHANNEL_3
                    chan = cmd.Channel3
                Case CSensor.ECMSChannel.CHANNEL_4
                    chan = cmd.Channel4
            End Select
            chan.Cmd_EnableChannel = True

            _ParentCommunicator.Transact(cmd, 5)
            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If chan.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    ' The empty Reset case still requires GOOD/GOOD statuses, so a failed reset of
                    ' the max and min throws like any other failure.
                    Select Case Op
                        Case EXGetMeasOp.Measure
                            AROD = chan.Rsp_AROD
                            RROD = chan.Rsp_RROD
                            SessionMaximum = chan.Rsp_Maximum
                            SessionMinimum = chan.Rsp_Minimum
                            Measurement = chan.Rsp_Measurement
                        Case EXGetMeasOp.Percents
                            PercentOfLimits = chan.Rsp_PercentLimits
                            PercentOfRange = chan.Rsp_PercentRange
                        Case EXGetMeasOp.Reset
                    End Select
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & chan.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using
    End Sub

#End Region

#Region "Filter"

    Friend Enum EXGetSetFilterOp
        State
        Type
        Length
    End Enum

    ''' <summary>
    ''' Reads the channel's current filter and returns its state, type or time length. All three
    ''' arrive in one reply, and Op only selects which one is returned.
    ''' </summary>
    Friend Function EXGetFilter(ByVal Op As EXGetSetFilterOp, ByVal Channel As CSensor.ECMSChannel) As Object
        Using _ParentCommunicator.commuLock.Lock
            Dim cmd As New MSP.CMD_GET_SET_FILTER
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_Operation = MSP.CMD_GET_SET_FILTER.EGetSetFilterOperation.GET_CURRENT_FILTER
            Dim chan As MSP.CMD_GET_SET_FILTER_CHAN = Nothing
            Select Case Channel
                Case CSensor.ECMSChannel.CHANNEL_1
                    chan = cmd.Channel1
                Case CSensor.ECMSChannel.CHANNEL_2
                    chan = cmd.Channel2
                Case CSensor.ECMSChannel.CHANNEL_3
                    chan = cmd.Channel3
                Case CSensor.ECMSChannel.CHANNEL_4
                    chan = cmd.Channel4
            End Select
            chan.Cmd_EnableChannel = True

            _ParentCommunicator.Transact(cmd, 5)
            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If chan.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    Select Case Op
                        Case EXGetSetFilterOp.Length
                            Return chan.Rsp_TimeLength
                        Case EXGetSetFilterOp.State
                            Return chan.Rsp_State
                        Case EXGetSetFilterOp.Type
                            Return chan.Rsp_Type
                    End Select
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & chan.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using

    End Function

    ''' <summary>
    ''' Performs a read-modify-write of one channel's filter. It reads the current state, type and
    ''' length, then sends SET_SPECIFIED_FILTER carrying all three with the one named by Op
    ''' replaced. Other filter settings on the channel are therefore preserved.
    ''' </summary>
    Friend Sub EXSetFilter(ByVal Op As EXGetSetFilterOp, ByVal Channel As CSensor.ECMSChannel, ByVal value As Object)
        Dim time As Single
        Dim state As CSensor.EFilterState
        Dim type As CSensor.EFilterType
        Using _ParentCommunicator.commuLock.Lock
            Dim chan As MSP.CMD_GET_SET_FILTER_CHAN = Nothing
            Dim cmd As MSP.CMD_GET_SET_FILTER
            cmd = New MSP.CMD_GET_SET_FILTER
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_Operation = MSP.CMD_GET_SET_FILTER.EGetSetFilterOperation.GET_CURRENT_FILTER

            Select Case Channel
                Case CSensor.ECMSChannel.CHANNEL_1
                    chan = cmd.Channel1
                Case CSensor.ECMSChannel.CHANNEL_2
                    chan = cmd.Channel2
                Case CSensor.ECMSChannel.CHANNEL_3
                    chan = cmd.Channel3
                Case CSensor.ECMSChannel.CHANNEL_4
                    chan = cmd.Channel4
            End Select
            chan.Cmd_EnableChannel = True

            _ParentCommunicator.Transact(cmd, 5)
            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If chan.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then
                    state = chan.Rsp_State
                    type = chan.Rsp_Type
                    time = chan.Rsp_TimeLength
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & chan.Rsp_StatusIndividual.ToString & ".")
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If

            ' chan is re-pointed at the channel inside the new command. Without this, the values
            ' below and the final status check would refer to the command that was already sent.
            cmd = New MSP.CMD_GET_SET_FILTER
            cmd.Cmd_DestAddress = Address
            cmd.Cmd_Operation = MSP.CMD_GET_SET_FILTER.EGetSetFilterOperation.SET_SPECIFIED_FILTER
            Select Case Channel
                Case CSensor.ECMSChannel.CHANNEL_1
                    chan = cmd.Channel1
                Case CSensor.ECMSChannel.CHANNEL_2
                    chan = cmd.Channel2
                Case CSensor.ECMSChannel.CHANNEL_3
                    chan = cmd.Channel3
                Case CSensor.ECMSChannel.CHANNEL_4
                    chan = cmd.Channel4
            End Select
            chan.Cmd_EnableChannel = True
            chan.Cmd_State = state
            chan.Cmd_Type = type
            chan.Cmd_TimeLength = time

            Select Case Op
                Case EXGetSetFilterOp.Length
                    chan.Cmd_TimeLength = value
                Case EXGetSetFilterOp.State
                    chan.Cmd_State = value
                Case EXGetSetFilterOp.Type
                    chan.Cmd_Type = value
            End Select

            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If Not chan.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then _
                    Throw New Exception("MSP Error, bad StatusIndividual: " & chan.Rsp_StatusIndividual.ToString & ".")
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using

    End Sub

#End Region


#Region "Zot"

    Friend Enum EXGetSetZotOp
        Zero
        OffsetTo
        OffsetBy
        TareTo
        TareBy
    End Enum

    ''' <summary>
    ''' Zeros, offsets or tares one channel by value. A MEASUREMENT_SIMULATION module of type
    ''' MEAS_EVI, asked to Zero, instead runs the zero macro, which reports separately for six EVI
    ''' modes and ignores Channel and value. The choice uses the cached class and type, so with the
    ''' Init defaults the per-channel path is taken.
    ''' </summary>
    Friend Sub EXSetZot(ByVal Op As EXGetSetZotOp, ByVal Channel As CSensor.ECMSChannel, ByVal value As Single)
        Using _ParentCommunicator.commuLock.Lock
            If _ModuleClass = CModule.EModuleClass.MEASUREMENT_SIMULATION And _
            _ModuleType = CModule.EModuleType.MEAS_EVI And _
            Op = EXGetSetZotOp.Zero Then
                Dim cmdSp As New MSP.CMD_FIELD_RECAL_ZERO_MACRO
                cmdSp.Cmd_DestAddress = Address
                _ParentCommunicator.Transact(cmdSp, 5)

                If cmdSp.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                    ' The macro counts as failed if any one of the six mode statuses is not GOOD.
                    ' The exception lists all six so the failing modes can be seen together.
                    If Not cmdSp.Rsp_StatusIndividual_EVI_CURRENT_MEAS = MSP.CMessage.EStatusIndividual.GOOD Or _
                    Not cmdSp.Rsp_StatusIndividual_EVI_CURRENT_SIM_MEAS = MSP.CMessage.EStatusIndividual.GOOD Or _
                    Not cmdSp.Rsp_StatusIndividual_EVI_CURRENT_SINK = MSP.CMessage.EStatusIndividual.GOOD Or _
                    Not cmdSp.Rsp_StatusIndividual_EVI_CURRENT_SOURCE = MSP.CMessage.EStatusIndividual.GOOD Or _
                    Not cmdSp.Rsp_StatusIndividual_EVI_VOLT_MEAS = MSP.CMessage.EStatusIndividual.GOOD Or _
                    Not cmdSp.Rsp_StatusIndividual_EVI_VOLT_SOURCE = MSP.CMessage.EStatusIndividual.GOOD Then _
                        Throw New Exception("MSP Error, EVI zero macro failed for one or more modes. " & _
                        "CURRENT_MEAS: " & cmdSp.Rsp_StatusIndividual_EVI_CURRENT_MEAS.ToString & ". " & _
                        "CURRENT_SIM_MEAS: " & cmdSp.Rsp_StatusIndividual_EVI_CURRENT_SIM_MEAS.ToString & ". " & _
                        "CURRENT_SINK: " & cmdSp.Rsp_StatusIndividual_EVI_CURRENT_SINK.ToString & ". " & _
                        "CURRENT_SOURCE: " & cmdSp.Rsp_StatusIndividual_EVI_CURRENT_SOURCE.ToString & ". " & _
                        "VOLT_MEAS: " & cmdSp.Rsp_StatusIndividual_EVI_VOLT_MEAS.ToString & ". " & _
                        "VOLT_SOURCE: " & cmdSp.Rsp_StatusIndividual_EVI_VOLT_SOURCE.ToString & ".")
                Else
                    Throw New Exception("MSP Error, bad StatusGeneral: " & cmdSp.Rsp_StatusGeneral.ToString & ".")
                End If
                Return
            End If

            ' Used when Op is not EXGetSetZotOp.Zero or the module is not an EVI measurement module.
            Dim chan As MSP.CMD_FIELD_RECAL_ZOT_CHAN = Nothing
            Dim cmd As New MSP.CMD_FIELD_RECAL_ZOT
            cmd.Cmd_DestAddress = Address
            Select Case Op
                Case EXGetSetZotOp.Zero
                    cmd.Cmd_Operation = MSP.CMD_FIELD_RECAL_ZOT.EFieldRecalZOTOperation.ZERO
                Case EXGetSetZotOp.OffsetTo
                    cmd.Cmd_Operation = MSP.CMD_FIELD_RECAL_ZOT.EFieldRecalZOTOperation.OFFSET_TO_VALUE
                Case EXGetSetZotOp.OffsetBy
                    cmd.Cmd_Operation = MSP.CMD_FIELD_RECAL_ZOT.EFieldRecalZOTOperation.OFFSET_BY_VALUE
                Case EXGetSetZotOp.TareTo
                    cmd.Cmd_Operation = MSP.CMD_FIELD_RECAL_ZOT.EFieldRecalZOTOperation.TARE_TO_VALUE
                Case EXGetSetZotOp.TareBy
                    cmd.Cmd_Operation = MSP.CMD_FIELD_RECAL_ZOT.EFieldRecalZOTOperation.TARE_BY_VALUE
            End Select

            Select Case Channel
                Case CSensor.ECMSChannel.CHANNEL_1
                    chan = cmd.Channel1
                Case CSensor.ECMSChannel.CHANNEL_2
                    chan = cmd.Channel2
                Case CSensor.ECMSChannel.CHANNEL_3
                    chan = cmd.Channel3
                Case CSensor.ECMSChannel.CHANNEL_4
                    chan = cmd.Channel4
            End Select
            ' For Zero the value is still sent with the channel. The To and By operations use it
            ' as the target or the amount, as their operation names indicate.
            chan.Cmd_EnableChannel = True
            chan.Cmd_Value = value

            _ParentCommunicator.Transact(cmd, 5)

            If cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD Then
                If Not chan.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD Then _
                    Throw New Exception("MSP Error, bad StatusIndividual: " & chan.Rsp_StatusIndividual.ToString & ".")
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmd.Rsp_StatusGeneral.ToString & ".")
            End If
        End Using

    End Sub

#End Region

End Class
