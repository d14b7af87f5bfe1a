Option Strict On
Option Explicit On

Imports Ralrolor.MSP, Ralrolor.ExceptionHelper, Ralrolor.CModule
Imports System.IO, System.Xml, System.Xml.Schema, System.Text
Imports System.Runtime.InteropServices

''' <summary>
''' A Device is a network of Modules, united under a single Stack S/N.
''' </summary>
''' <remarks>
''' <para>For the purposes of this API, a 'Device' is a network of
''' communication-enabled Modules, united under a single Stack S/N
''' which speak the MSP protocol.</para>
''' <para>Features:</para>
''' <list type="bullet">
''' <item><see cref="CModule">Modules</see></item>
''' </list>
''' </remarks>
<ClassInterface(ClassInterfaceType.None), ComVisible(True)> _
Public Class CDevice
    Implements IDevice, IComparable

#Region " Member Fields, Constants, Constructors "

    Public Const ClassId As String = "310F674A-897E-4643-BF6C-68790C5C10C0"
    Public Const InterfaceId As String = "1A41E8A1-F1AE-4a44-A8B1-19C621ED73F9"
    Public Const EventsId As String = "460B37F4-6D83-4d3f-BACE-0FE8C5955A43"

    Friend _ParentCommunicator As Communicator
    Friend _NetworkAddress As Byte
    Friend _Name As String
    Friend _StackSN As String

    Friend _ProductName As String
    Friend _ProductID As String

    Friend _ComBridgeModule As CModule
    Friend _Modules() As CModule

    Rem  Additional members for managing the LFE File.
    Private _modStorage As CModule
    ' Replace with the 8-byte LFE file key
    Private _lfeFileKey() As Byte = {&H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S}
    ''' <summary>
    ''' Memory type and header address are replaced from the ComBridge's location record on
    ''' every load and dump; the three coefficient table addresses below are used exactly as
    ''' written here.
    ''' </summary>
    Private _lfeMemoryType As EMemoryType = EMemoryType.EE03_ANALOG
    ''' <summary>
    ''' The header spans 0x2000 to 0x207F (128 bytes). The tables follow at 32-byte steps,
    ''' 0x2080, 0x20A0 and 0x20C0, and each uses 28 of its 32 bytes.
    ''' </summary>
    Private _lfeHeaderAddy As Integer = &H2000
    Private _lfeHeaderLen As Integer = 128
    Private _clsCoefAddy As Integer = &H2080
    Private _clsCoefLen As Integer = 28
    Private _unvCoefAddy As Integer = &H20A0
    Private _unvCoefLen As Integer = 28
    Private _unv2CoefAddy As Integer = &H20C0
    Private _unv2CoefLen As Integer = 28
    ''' <summary>
    ''' Upper bounds are length minus one, so each buffer holds exactly its region's length.
    ''' These buffers are fields shared by every load and dump, and a load writes every byte of
    ''' all four.
    ''' </summary>
    Private _lfeHeader(_lfeHeaderLen - 1) As Byte
    Private _clsCoef(_clsCoefLen - 1) As Byte
    Private _unvCoef(_unvCoefLen - 1) As Byte
    Private _unv2Coef(_unv2CoefLen - 1) As Byte

#End Region '------------------------------------ member fields, constants, constructors

#Region " Object Overloads (Equals, ToString, ...) "

    ''' <summary>
    ''' Default constructor; not allowed for this Class instance.
    ''' </summary>
    ''' <remarks>An Owner is required to create instances of this Class;
    ''' instantiating by reference to a Communicator object is currently the only way to
    ''' accomplish this. Dependency on the Communicator class is intential since this
    ''' class and its members may be exposed to end-users. Given this dependency,
    ''' explicit construction of this Class instance is prohibited, even internally.</remarks>
    Public Sub New()
        Throw New Exception("Parameterless construction not allowed.  " + _
                            "An Owner must be defined.  " + _
                            "Use CDevice.New(Owner) instead.")
    End Sub

    ''' <summary>
    ''' Copy constructor; not allowed for this Class instance.
    ''' </summary>
    ''' <param name="CopyFrom">The Device instance to copy from</param>
    ''' <remarks>An Owner is required to create instances of this Class;
    ''' instantiating by reference to a Communicator object is currently the only way to
    ''' accomplish this. Dependency on the Communicator class is intential since this
    ''' class and its members may be exposed to end-users. Given this dependency,
    ''' copy construction of this Class instance is prohibited, even internally.</remarks>
    Public Sub New(ByVal CopyFrom As CDevice)
        Throw New Exception("Copy construction not allowed.  " + _
                            "Use a reference to the original CDevice instance instead.")
    End Sub

    ''' <summary>
    ''' Constructor; declares a Parent Communicator.
    ''' </summary>
    ''' <param name="Owner">A reference to the instance of the Communicator class using the Device</param>
    ''' <remarks>See the paragraph under <see cref="New(Ralrolor.CDevice)"/> for more detail regarding
    ''' instantiating this Class.</remarks>
    Public Sub New(ByVal Owner As Communicator)
        ' Every member that talks to the network goes through _ParentCommunicator, so it is
        ' set before Init runs.
        If (Owner Is Nothing) Then Throw New Exception("An existing, non-null Owner must be provided")
        _ParentCommunicator = Owner
        Init()
    End Sub

    ''' <summary>
    ''' Object Initialization
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub Init()
        _NetworkAddress = 240
        _Name = ""
        _StackSN = ""
        _ProductName = ""
        _ProductID = ""
        _ComBridgeModule = Nothing
        _Modules = Nothing
    End Sub

    ''' <summary>
    ''' Compare two Objects to determine equality (not yet implemented)
    ''' </summary>
    ''' <param name="obj">Another Object to check for equality tio this one.</param>
    ''' <returns>True if equal, False otherwise</returns>
    ''' <remarks>For this Class instance, this method has not yet been implemented</remarks>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Get a string representation of this Device instance
    ''' </summary>
    ''' <returns>A string representing this Device instance</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Return _ComBridgeModule.Address
    End Function

    ''' <summary>
    ''' Perform a (nondestructive) software reset on the device
    ''' </summary>
    ''' <remarks>All communications and data sampling will be interrupted; no data will be
    ''' lost until the next sampling event but cannot be recovered once lost.</remarks>
    <ComVisible(True)> Public Overridable Sub Reset() Implements IDevice.Reset
        ' Every module other than the ComBridge, matched by module address, is reset first.
        ' The ComBridge is reset only after the loop.
        For Each mod1 As CModule In _Modules
            If (mod1 IsNot Nothing) AndAlso (mod1._Address.ModuleAddress <> _ComBridgeModule._Address.ModuleAddress) Then
                mod1.Reset()
            End If
        Next
        If (_ComBridgeModule IsNot Nothing) Then _ComBridgeModule.Reset()
    End Sub

#End Region '------------------------------------------ object overloads (equals, ToString, ...)

#Region " Properties "

    ''' <summary>
    ''' Get or change the Name of this Device.
    ''' </summary>
    ''' <value>A well-formed ASCII string of up to 16 characters, not counting the null
    ''' terminator</value>
    ''' <returns>A well-formed string of up to 16 characters, not counting the null
    ''' terminator</returns>
    ''' <remarks>GET: each time this property is read, a network query will be performed.
    ''' SET: any changes are immediately persisted to non-volatile memory (EEPROM).</remarks>
    Public Overridable Property Name() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements IDevice.Name
        Get
            ' The lock is held across both the query and the cache update.
            Using lock = _ParentCommunicator.commuLock.Lock
                _Name = _ComBridgeModule.EXGetName(EXGetSetNameOp.Device)
                Return _Name
            End Using
        End Get
        Set(ByVal value As String)
            Using lock = _ParentCommunicator.commuLock.Lock
                _ComBridgeModule.EXSetName(EXGetSetNameOp.Device, value)
                ' _Name changes only after EXSetName returns, so a failed write leaves the
                ' cached name as it was.
                _Name = value
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Specifies or retrieves the Stack S/N of this Device
    ''' </summary>
    ''' <value>A well-formed ASCII string of up to 16 characters, not counting the null
    ''' terminator</value>
    ''' <returns>A well-formed ASCII string of up to 16 characters, not counting the null
    ''' terminator</returns>
    ''' <remarks>GET: each time this property is read, a network query will be performed.
    ''' SET: not allowed for this Class instance at runtime.</remarks>
    Public Overridable ReadOnly Property StackSN() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements IDevice.StackSN
        Get
            Using lock = _ParentCommunicator.commuLock.Lock
                ' This refreshes _StackSN, which CompareTo sorts on.
                _StackSN = CStr(_ComBridgeModule.EXGetInfoModule(EXGetInfoModuleOp.StackSN))
                Return _StackSN
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Gets the current Firmware Suite Release info for this Device.
    ''' </summary>
    ''' <value>A well-formed ASCII string of up to 16 characters, not counting the null
    ''' terminator</value>
    ''' <returns>A well-formed ASCII string of up to 16 characters, not counting the null
    ''' terminator</returns>
    ''' <remarks>GET: each time this property is read, a network query will be performed.</remarks>
    Public Overridable ReadOnly Property FirmwareSuiteRev() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements IDevice.FirmwareSuiteRev
        Get
            Using lock = _ParentCommunicator.commuLock.Lock
                Return CStr(_ComBridgeModule.EXGetInfoModule(EXGetInfoModuleOp.FirmwareSuiteRev))
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Gets either the Alias or the SKU of this Device's ComBridge
    ''' </summary>
    ''' <value>A well-formed ASCII string of up to 16 characters, not counting the null
    ''' terminator</value>
    ''' <returns>A well-formed ASCII string of up to 16 characters, not counting the null
    ''' terminator</returns>
    ''' <remarks>GET: each time this property is read, a network query will be performed.</remarks>
    Public Overridable ReadOnly Property ProductName() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements IDevice.ProductName
        Get
            Using lock = _ParentCommunicator.commuLock.Lock
                ' This refreshes _ProductName, the first key CompareTo sorts on.
                _ProductName = CStr(_ComBridgeModule.EXGetInfoModule(EXGetInfoModuleOp.ProductName))
                Return _ProductName
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Gets the Product ID of this Device's ComBridge
    ''' </summary>
    ''' <value>A well-formed ASCII string of up to 16 characters, not counting the null
    ''' terminator</value>
    ''' <returns>A well-formed ASCII string of up to 16 characters, not counting the null
    ''' terminator</returns>
    ''' <remarks>GET: each time this property is read, a network query will be performed.</remarks>
    Friend Overridable ReadOnly Property ProductID() As <MarshalAs(UnmanagedType.AnsiBStr)> String
        Get
            Using lock = _ParentCommunicator.commuLock.Lock
                _ProductID = _ComBridgeModule.EXGetProductID()
                Return _ProductID
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Get this Device's ComBridge Module
    ''' </summary>
    ''' <value>A well-accessible CModule instance.</value>
    ''' <returns>A well-accessible CModule instance.</returns>
    ''' <remarks>GET: each time this property is read, a network query will be performed.
    ''' Always returns a cached value after an initial network query.</remarks>
    Public Overridable ReadOnly Property ComBridgeModule() As CModule Implements IDevice.ComBridgeModule
        Get
            Return _ComBridgeModule
        End Get
    End Property

    ''' <summary>
    ''' Returns an array of references to all Module instances within this Device; does
    ''' not include this Device's ComBridge.
    ''' </summary>
    ''' <value>An array of one or more CModule instances referenced by an Object variable,
    ''' where each array element represents a single Module instance within this Device.</value>
    ''' <returns>An array of one or more CModule instances referenced by an Object variable,
    ''' where each array element represents a single Module instance within this Device.</returns>
    ''' <remarks>GET: each time this property is read, a network query will be performed.
    ''' Always returns a cached value after an initial network query.</remarks>
    Public Overridable ReadOnly Property Modules() As CModule() Implements IDevice.Modules
        Get
            ' This returns the cached array itself with no query, so callers share the same
            ' array.
            Return Me._Modules
        End Get
    End Property

    ''' <summary>
    ''' Returns an array of references to all Module instances within this Device; does
    ''' not include this Device's ComBridge.
    ''' </summary>
    ''' <value>An array of one or more CModule instances referenced by an Object variable,
    ''' where each array element represents a single Module instance within this Device.</value>
    ''' <returns>An array of one or more CModule instances referenced by an Object variable,
    ''' where each array element represents a single Module instance within this Device.</returns>
    ''' <remarks>GET: each time this property is read, a network query will be performed.
    ''' Always returns a cached value after an initial network query.
    ''' Scripting-friendly method</remarks>
    <ComVisible(True)> Public Overridable Function iopGetModules() As CModule() Implements IDevice.iopGetModules
        Return Modules
    End Function
#End Region '-------------------------------------------------------------------- properties

#Region " Methods "

    ''' <summary>
    ''' Find or re-find the modules on this device
    ''' </summary>
    ''' <remarks>Refreshes cached module list</remarks>
    <ComVisible(True)> Public Overridable Sub FindModules() Implements IDevice.FindModules
        ' Discovery for this device is delegated to the parent Communicator.
        _ParentCommunicator.FindModules(Me)
    End Sub

    ''' <summary>
    ''' Query and update cached data from the network
    ''' </summary>
    ''' <remarks>Use this to recover from a changed device StackSN or ComBridgeAddress
    ''' </remarks>
    Friend Sub RefreshCachedData()
        Using lock = _ParentCommunicator.commuLock.Lock
            ' Flush internally cached data, error if appropriate
            If (Me._ComBridgeModule Is Nothing) Then
                Throw New Exception("A ComBridgeModule must be present in order to RefreshCachedData on this device")
            End If

            ' Query stackSn and ProductName
            Dim cmss As New CMD_GET_SET_INFO
            cmss.Cmd_DestAddress = _ComBridgeModule.Address
            cmss.Cmd_InfoType = CMD_GET_SET_INFO.EInfoType.MODULE_BASIC_SUMMARY
            cmss.Cmd_Operation = CMD_GET_SET_INFO.EGetSetInfoOperation.GET_INFO
            _ParentCommunicator.Transact(DirectCast(cmss, CCMD), 5)
            If (cmss.Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD) Then
                ' SENSOR_NOT_ACTIVE is accepted like GOOD. Any other status throws before
                ' _StackSN or _ProductName change.
                If (cmss.Info_ModuleBasicSummary.Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD) _
                    Or (cmss.Info_ModuleBasicSummary.Rsp_StatusIndividual = CMessage.EStatusIndividual.SENSOR_NOT_ACTIVE) Then
                    _StackSN = cmss.Info_ModuleBasicSummary.Rsp_StackSN
                    _ProductName = cmss.Info_ModuleBasicSummary.Rsp_ProductName
                Else
                    Throw New Exception("MSP Error, bad StatusIndividual: " & cmss.Info_ModuleBasicSummary.Rsp_StatusIndividual.ToString & vbNullString)
                End If
            Else
                Throw New Exception("MSP Error, bad StatusGeneral: " & cmss.Rsp_StatusGeneral.ToString & vbNullString)
            End If

            ' Query (apply) the Name
            Try
                ' Reading Name and ProductID refreshes _Name and _ProductID as a side effect.
                ' Failures are swallowed so the StackSN and ProductName already stored stay in
                ' place.
                Dim str As String = Name
            Catch ex As Exception

            End Try
            ' Query (apply) the ProductID
            Try
                Dim str As String = ProductID
            Catch ex As Exception

            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Searches the device for Module instances' by searching by their 'Class' and/or 'Type' values. 
    ''' </summary>
    ''' <param name="ModuleClass">The 'Class' type of Module to search for.  If left blank, 'UNKNOWN' is assumed.</param>
    ''' <param name="ModuleType">The specific 'Type' of Module to search for.  If left blank, 'UNKNOWN' is assumed.</param>
    ''' <returns>An array of one or more CModule instances referenced by an Object variable,
    ''' where each array element represents a single Module which matches the seach criteria.</returns>
    ''' <remarks>GET: each time this property is read, a network query will be performed.
    ''' Always returns a cached value after an initial network query.
    ''' Scripting-friendly method</remarks>
    <ComVisible(True)> Public Overridable Function SelectModules(ByVal ModuleClass As CModule.EModuleClass, Optional ByVal ModuleType As EModuleType = EModuleType.UNKNOWN) As CModule() Implements IDevice.SelectModules
        Dim tempList As New ArrayList

        If (_ComBridgeModule IsNot Nothing) Then
            ' Class must match exactly. UNKNOWN is a wildcard for ModuleType only, so an
            ' UNKNOWN class matches only modules whose class is UNKNOWN.
            If (_ComBridgeModule._ModuleClass = ModuleClass) And ((_ComBridgeModule._ModuleType = ModuleType) Or (ModuleType = EModuleType.UNKNOWN)) Then
                tempList.Add(_ComBridgeModule)
            End If
        End If
        If (_Modules IsNot Nothing) Then
            For Each Module1 As CModule In _Modules
                ' The ComBridge is skipped by reference so it is not listed twice when it also
                ' appears in _Modules.
                If (Module1 IsNot Nothing) AndAlso (Not Object.ReferenceEquals(Module1, _ComBridgeModule)) Then
                    If (Module1._ModuleClass = ModuleClass) And ((Module1._ModuleType = ModuleType) Or (ModuleType = EModuleType.UNKNOWN)) Then
                        tempList.Add(Module1)
                    End If
                End If
            Next
        End If
        ' Finish up
        SelectModules = CType(tempList.ToArray(GetType(CModule)), CModule())
        ' Results are ordered by CModule's own comparison. No match gives an empty array, not
        ' Nothing.
        Array.Sort(SelectModules)
    End Function

    ''' <summary>
    ''' Searches the Device's Modules for those whose Name, Serial Number, Tag Name, Description,
    ''' or Asset Number contain a given string.
    ''' </summary>
    ''' <param name="SearchString">The search string to use.</param>
    ''' <returns>An array of one or more CModule instances referenced by an Object variable,
    ''' where each array element represents a single Module which matches the seach criteria.</returns>
    ''' <remarks>GET: each time this property is read, a network query will be performed.
    ''' Always returns a cached value after an initial network query.
    ''' Scripting-friendly method</remarks>
    <ComVisible(True)> Public Overridable Function SelectModules(ByVal SearchString As String) As CModule() Implements IDevice.SelectModules
        Dim tempList As New ArrayList

        ' Contains is an ordinal, case-sensitive match. An empty SearchString matches every
        ' module, and Nothing throws ArgumentNullException.
        If (_ComBridgeModule._Name.Contains(SearchString) Or _
            _ComBridgeModule._ModuleSN.Contains(SearchString) Or _
            _ComBridgeModule._Description.Contains(SearchString) Or _
            _ComBridgeModule._TagName.Contains(SearchString) Or _
            _ComBridgeModule._AssetNumber.Contains(SearchString)) Then
            tempList.Add(_ComBridgeModule)
        End If

        For Each module1 As CModule In _Modules
            If (module1 IsNot Nothing) AndAlso (Not Object.ReferenceEquals(module1, _ComBridgeModule)) Then
                If (module1._Name.Contains(SearchString) Or _
                    module1._ModuleSN.Contains(SearchString) Or _
                    module1._Description.Contains(SearchString) Or _
                    module1._TagName.Contains(SearchString) Or _
                    module1._AssetNumber.Contains(SearchString)) Then
                    tempList.Add(module1)
                End If
            End If
        Next

        SelectModules = CType(tempList.ToArray(GetType(CModule)), CModule())
        Array.Sort(SelectModules)
    End Function

    ''' <summary>
    ''' Searches the device for a specific Module by its 'Name'.
    ''' </summary>
    ''' <returns>A reference to a specific CModule instance, less than or equal to the size of one array
    ''' element in DevCurrentModuleArray().  If no match is found Nothing is returned.</returns>
    ''' <param name="Name">The Name Property of the module to search for.</param>
    ''' <remarks>
    ''' GET: each time this property is read, a network query will be performed.
    ''' Always returns a cached value after an initial network query.
    ''' </remarks>
    <ComVisible(True)> Public Overridable Function SModule(ByVal Name As String) As CModule Implements IDevice.SModule
        For Each mod1 As CModule In _Modules
            ' The match is exact and case-sensitive, and the first module in array order wins.
            If (mod1._Name = Name) Then
                Return mod1
            End If
        Next
        Return Nothing
    End Function

#End Region '------------------------------------------------------------------- methods

#Region " Non-API methods/props not to be serialized or exposed for end-users "

#Region "Implements IComparable"

    ''' <summary>
    ''' Determines how to sort a collection of CDevice instances by comparing them to one another.
    ''' </summary>
    ''' <param name="obj">One instance of CDevice to compare against this one.</param>
    ''' <returns>-1 if the targetter is 'less than' the target; 0 if equal; 1 if 'greater than'</returns>
    ''' <remarks></remarks>
    <ComVisible(True)> Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim rtnvalue As Integer
        Dim targ As CDevice = CType(obj, CDevice)
        rtnvalue = 0

        ' Start with ProductName
        rtnvalue = _ProductName.CompareTo(targ._ProductName)
        If (rtnvalue = 0) Then
            ' Then sort by StackSN
            rtnvalue = _StackSN.CompareTo(targ._StackSN)
            If (rtnvalue = 0) Then
                ' Then Network Address
                rtnvalue = _NetworkAddress.CompareTo(targ._NetworkAddress)
            End If
        End If

        Return rtnvalue
    End Function

#End Region '---------------------------------------------------- implements IComparable

#Region "LFE File Implementation"

    <ComVisible(False)> Friend Overridable Sub LoadLFEString(ByVal LFEInfoString As String)
        Try
            ' Load the schema information
            Dim lfeStream As MemoryStream = New MemoryStream((Encoding.UTF8.GetBytes(My.Resources.LFEXsd)))
            Dim lfeSchemaReader As XmlReader = XmlReader.Create(lfeStream)

            'Load the xml and validate it's contents.
            Dim xmlConfig As New XmlDocument()
            ' With no resolver, external references in the document are not fetched during
            ' loading.
            xmlConfig.XmlResolver = Nothing
            xmlConfig.LoadXml(LFEInfoString)
            ' The schema is attached after loading, and Validate checks the whole document.
            ' With no handler, the first schema error throws and is wrapped below, so an
            ' invalid document never reaches LoadLFEWorker.
            xmlConfig.Schemas.Add(Nothing, lfeSchemaReader)
            xmlConfig.Validate(Nothing)

            ' Peform the configuration
            LoadLFEWorker(xmlConfig)

        Catch ex As Exception
            Throw New Exception("An error occurred while loading the LFE string.", ex)
        End Try
    End Sub

    <ComVisible(False)> Friend Overridable Sub LoadLFEFile(ByVal Filename As String)
        Try
            ' Load the schema information
            Dim lfeStream As MemoryStream = New MemoryStream((Encoding.UTF8.GetBytes(My.Resources.LFEXsd)))
            Dim lfeSchemaReader As XmlReader = XmlReader.Create(lfeStream)

            'Load the xml and validate it's contents.
            Dim xmlConfig As New XmlDocument()
            xmlConfig.XmlResolver = Nothing
            xmlConfig.Load(Filename)
            xmlConfig.Schemas.Add(Nothing, lfeSchemaReader)
            xmlConfig.Validate(Nothing)

            ' Peform the configuration
            LoadLFEWorker(xmlConfig)

        Catch ex As Exception
            Throw New Exception("An error occurred while loading the LFE file.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Produces a string representing a Xml object containing LFE data from the device.
    ''' </summary>
    ''' <returns>String</returns>
    ''' <remarks>Return type:  String
    ''' Returns a string of an XML object containing LFE file information.
    ''' </remarks>
    <ComVisible(True)> Public Overridable Function DumpLFEString() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements IDevice.DumpLFEString
        Dim cfg As New XmlDocument
        DumpLFEWorker(cfg)
        Return cfg.OuterXml
    End Function

    ''' <summary>
    ''' Produces a file containing LFE data for this device.
    ''' </summary>
    ''' <param name="Filename"></param>
    ''' <remarks>Produces a file containing LFE data for this device.
    ''' </remarks>
    <ComVisible(True)> Public Overridable Sub DumpLFEFile(ByVal Filename As String) Implements IDevice.DumpLFEFile
        Dim cfg As New XmlDocument
        DumpLFEWorker(cfg)
        ' Save only runs after DumpLFEWorker has validated the document, so a failed dump
        ' creates no file.
        cfg.Save(Filename)
    End Sub

    Private Sub LoadLFEWorker(ByRef cfg As XmlDocument)
        Try
            ' The root element must be in the schema's target namespace. Appending an empty
            ' string makes a missing namespace compare as empty text.
            If (cfg.DocumentElement.NamespaceURI + "" <> "http://www.ralrolor.com/schema/LFE.xsd") Then
                Throw New Exception("Invalid namespace " + cfg.DocumentElement.NamespaceURI)
            End If

            ' Declare variables
            Dim LFEHeaderRev As Integer = 0
            Dim CoefficientTableRev As Integer = 0

            ' Check LFEHeaderRev
            LFEHeaderRev = CInt(cfg.DocumentElement.Item("LFEHeaderRev").InnerText)
            ' Only revision 1 of each is accepted, here and in DumpLFEWorker. These checks run
            ' before IdentifyLFEFileLocation, so an unsupported file causes no device access.
            If (LFEHeaderRev <> 1) Then Throw New Exception("LFEHeaderRev " & LFEHeaderRev & " not supported")

            ' Check CoefficientTableRev 
            CoefficientTableRev = CInt(cfg.DocumentElement.Item("CoefficientTableRev").InnerText)
            If (CoefficientTableRev <> 1) Then Throw New Exception("VFIConfigRev " & CoefficientTableRev & " not supported")

            ' Identify the LFE file locations based on the device's ComBridge configuration
            IdentifyLFEFileLocation()

            ' Populate the LFEheader file
            Dim lfeSN, lfeModNum, ffsSN, mdtSN, calfid As String
            Dim calDate As Date
            Dim clsCnt As Integer
            Dim clsC1, clsC2, clsC3, clsC4, clsC5 As Single
            Dim unvCnt As Integer
            Dim unvC1, unvC2, unvC3, unvC4, unvC5 As Single
            ' When the Unv2 elements are absent, the count byte is written as 0xFF (255) and
            ' each coefficient as 255.0. DumpLFEWorker reads a count byte of 0xFF as no
            ' second-order table and omits those elements, so such a file round-trips without
            ' them.
            Dim unv2Cnt As Integer = &HFF
            Dim unv2C1 As Single = &HFF
            Dim unv2C2 As Single = &HFF
            Dim unv2C3 As Single = &HFF
            Dim unv2C4 As Single = &HFF
            Dim unv2C5 As Single = &HFF


            Dim HardwareRev As Integer
            HardwareRev = CInt(cfg.DocumentElement.Item("HardwareRev").InnerText)
            lfeSN = cfg.DocumentElement.Item("LFESerialNumber").InnerText
            lfeModNum = cfg.DocumentElement.Item("LFEModelNumber").InnerText
            calDate = CDate(cfg.DocumentElement.Item("CalibrationDate").InnerText)
            calfid = cfg.DocumentElement.Item("CalibrationFileName").InnerText
            mdtSN = cfg.DocumentElement.Item("MDTSerialNumber").InnerText
            ffsSN = cfg.DocumentElement.Item("FlowStandardSerialNumber").InnerText

            clsCnt = CInt(cfg.DocumentElement.Item("ClsCoefficientCount").InnerText)
            clsC1 = CSng(cfg.DocumentElement.Item("ClsCoefficient1").InnerText)
            clsC2 = CSng(cfg.DocumentElement.Item("ClsCoefficient2").InnerText)
            clsC3 = CSng(cfg.DocumentElement.Item("ClsCoefficient3").InnerText)
            clsC4 = CSng(cfg.DocumentElement.Item("ClsCoefficient4").InnerText)
            clsC5 = CSng(cfg.DocumentElement.Item("ClsCoefficient5").InnerText)

            unvCnt = CInt(cfg.DocumentElement.Item("UnvCoefficientCount").InnerText)
            unvC1 = CSng(cfg.DocumentElement.Item("UnvCoefficient1").InnerText)
            unvC2 = CSng(cfg.DocumentElement.Item("UnvCoefficient2").InnerText)
            unvC3 = CSng(cfg.DocumentElement.Item("UnvCoefficient3").InnerText)
            unvC4 = CSng(cfg.DocumentElement.Item("UnvCoefficient4").InnerText)
            unvC5 = CSng(cfg.DocumentElement.Item("UnvCoefficient5").InnerText)

            Dim xn As XmlNode
            xn = cfg.DocumentElement.Item("Unv2CoefficientCount")
            ' Each Unv2 element is optional and read on its own, so a file with a count but
            ' missing coefficients keeps 255.0 for the missing ones.
            If (Not xn Is Nothing) Then unv2Cnt = CInt(xn.InnerText)
            xn = cfg.DocumentElement.Item("Unv2Coefficient1")
            If (Not xn Is Nothing) Then unv2C1 = CSng(xn.InnerText)
            xn = cfg.DocumentElement.Item("Unv2Coefficient2")
            If (Not xn Is Nothing) Then unv2C2 = CSng(xn.InnerText)
            xn = cfg.DocumentElement.Item("Unv2Coefficient3")
            If (Not xn Is Nothing) Then unv2C3 = CSng(xn.InnerText)
            xn = cfg.DocumentElement.Item("Unv2Coefficient4")
            If (Not xn Is Nothing) Then unv2C4 = CSng(xn.InnerText)
            xn = cfg.DocumentElement.Item("Unv2Coefficient5")
            If (Not xn Is Nothing) Then unv2C5 = CSng(xn.InnerText)

            Dim bytes4(3) As Byte
            ' Header layout: bytes 0-7 hold the file key, 8 the header rev, 9 the coefficient
            ' table rev, and 10 the hardware rev; 11-23 are 0xFF. Bytes 24-119 hold six
            ' 16-byte ANSI text fields (24 + 6*16 = 120), and 120-127 are 0xFF. DumpLFEWorker
            ' reads the same offsets.
            Buffer.BlockCopy(_lfeFileKey, 0, _lfeHeader, 0, 8)
            _lfeHeader(8) = CByte(LFEHeaderRev)
            _lfeHeader(9) = CByte(CoefficientTableRev)
            ' A HardwareRev outside 0-255 makes CByte throw, which surfaces as "Nothing
            ' loaded."
            _lfeHeader(10) = CByte(HardwareRev)
            ' Reserved bytes are written as 0xFF on every load rather than left holding
            ' whatever an earlier dump put in the shared buffer.
            _lfeHeader(11) = &HFF
            _lfeHeader(12) = &HFF
            _lfeHeader(13) = &HFF
            _lfeHeader(14) = &HFF
            _lfeHeader(15) = &HFF
            _lfeHeader(16) = &HFF
            _lfeHeader(17) = &HFF
            _lfeHeader(18) = &HFF
            _lfeHeader(19) = &HFF
            _lfeHeader(20) = &HFF
            _lfeHeader(21) = &HFF
            _lfeHeader(22) = &HFF
            _lfeHeader(23) = &HFF
            Buffer.BlockCopy(Communicator.ToAnsiBytes(lfeSN, 16), 0, _lfeHeader, 24, 16)
            Buffer.BlockCopy(Communicator.ToAnsiBytes(lfeModNum, 16), 0, _lfeHeader, 40, 16)
            ' The date is stored as 16 bytes of MM/dd/yyyy text, and DumpLFEWorker parses it
            ' back with CDate. The "/" in the format is replaced by the current culture's date
            ' separator.
            Buffer.BlockCopy(Communicator.ToAnsiBytes(calDate.ToString("MM/dd/yyyy"), 16), 0, _lfeHeader, 56, 16)
            Buffer.BlockCopy(Communicator.ToAnsiBytes(calfid, 16), 0, _lfeHeader, 72, 16)
            Buffer.BlockCopy(Communicator.ToAnsiBytes(mdtSN, 16), 0, _lfeHeader, 88, 16)
            Buffer.BlockCopy(Communicator.ToAnsiBytes(ffsSN, 16), 0, _lfeHeader, 104, 16)
            _lfeHeader(120) = &HFF
            _lfeHeader(121) = &HFF
            _lfeHeader(122) = &HFF
            _lfeHeader(123) = &HFF
            _lfeHeader(124) = &HFF
            _lfeHeader(125) = &HFF
            _lfeHeader(126) = &HFF
            _lfeHeader(127) = &HFF

            ' Table layout: byte 0 is the count and bytes 1-7 are 0xFF. Bytes 8-27 hold five
            ' Singles of 4 bytes each (8 + 5*4 = 28 = _clsCoefLen). A count outside 0-255
            ' makes CByte throw.
            _clsCoef(0) = CByte(clsCnt)
            _clsCoef(1) = &HFF
            _clsCoef(2) = &HFF
            _clsCoef(3) = &HFF
            _clsCoef(4) = &HFF
            _clsCoef(5) = &HFF
            _clsCoef(6) = &HFF
            _clsCoef(7) = &HFF
            ' GetBytes uses the machine's byte order, as does ToSingle in DumpLFEWorker, so
            ' values written and read on the same machine round-trip.
            bytes4 = BitConverter.GetBytes(clsC1)
            Buffer.BlockCopy(bytes4, 0, _clsCoef, 8, 4)
            bytes4 = BitConverter.GetBytes(clsC2)
            Buffer.BlockCopy(bytes4, 0, _clsCoef, 12, 4)
            bytes4 = BitConverter.GetBytes(clsC3)
            Buffer.BlockCopy(bytes4, 0, _clsCoef, 16, 4)
            bytes4 = BitConverter.GetBytes(clsC4)
            Buffer.BlockCopy(bytes4, 0, _clsCoef, 20, 4)
            bytes4 = BitConverter.GetBytes(clsC5)
            Buffer.BlockCopy(bytes4, 0, _clsCoef, 24, 4)

            ' Same layout as the classic table: count, seven 0xFF bytes, then five Singles.
            _unvCoef(0) = CByte(unvCnt)
            _unvCoef(1) = &HFF
            _unvCoef(2) = &HFF
            _unvCoef(3) = &HFF
            _unvCoef(4) = &HFF
            _unvCoef(5) = &HFF
            _unvCoef(6) = &HFF
            _unvCoef(7) = &HFF
            bytes4 = BitConverter.GetBytes(unvC1)
            Buffer.BlockCopy(bytes4, 0, _unvCoef, 8, 4)
            bytes4 = BitConverter.GetBytes(unvC2)
            Buffer.BlockCopy(bytes4, 0, _unvCoef, 12, 4)
            bytes4 = BitConverter.GetBytes(unvC3)
            Buffer.BlockCopy(bytes4, 0, _unvCoef, 16, 4)
            bytes4 = BitConverter.GetBytes(unvC4)
            Buffer.BlockCopy(bytes4, 0, _unvCoef, 20, 4)
            bytes4 = BitConverter.GetBytes(unvC5)
            Buffer.BlockCopy(bytes4, 0, _unvCoef, 24, 4)

            _unv2Coef(0) = CByte(unv2Cnt)
            _unv2Coef(1) = &HFF
            _unv2Coef(2) = &HFF
            _unv2Coef(3) = &HFF
            _unv2Coef(4) = &HFF
            _unv2Coef(5) = &HFF
            _unv2Coef(6) = &HFF
            _unv2Coef(7) = &HFF
            bytes4 = BitConverter.GetBytes(unv2C1)
            Buffer.BlockCopy(bytes4, 0, _unv2Coef, 8, 4)
            bytes4 = BitConverter.GetBytes(unv2C2)
            Buffer.BlockCopy(bytes4, 0, _unv2Coef, 12, 4)
            bytes4 = BitConverter.GetBytes(unv2C3)
            Buffer.BlockCopy(bytes4, 0, _unv2Coef, 16, 4)
            bytes4 = BitConverter.GetBytes(unv2C4)
            Buffer.BlockCopy(bytes4, 0, _unv2Coef, 20, 4)
            bytes4 = BitConverter.GetBytes(unv2C5)
            Buffer.BlockCopy(bytes4, 0, _unv2Coef, 24, 4)

        Catch ex As Exception
            ' This Try only reads the device's location record and fills local buffers, so a
            ' failure here leaves the LFE area untouched.
            Throw New Exception("Nothing loaded.", ex)
        End Try

        ' Now that all the data is stored into variables, load the variables into the hardware.
        Try
            ' Loading the LFE Header Information
            _ParentCommunicator.LoadMemory(False, _modStorage.Address, _lfeMemoryType, _lfeHeaderAddy, _lfeHeaderLen, _lfeHeader)
            ' The four regions are written one after another, header first, with no rollback.
            ' If a later write fails, the earlier regions are already on the device, which is
            ' what "partially loaded" reports.
            _ParentCommunicator.LoadMemory(False, _modStorage.Address, _lfeMemoryType, _clsCoefAddy, _clsCoefLen, _clsCoef)
            _ParentCommunicator.LoadMemory(False, _modStorage.Address, _lfeMemoryType, _unvCoefAddy, _unvCoefLen, _unvCoef)
            _ParentCommunicator.LoadMemory(False, _modStorage.Address, _lfeMemoryType, _unv2CoefAddy, _unv2CoefLen, _unv2Coef)
        Catch ex As Exception
            Throw New Exception("File may be partially loaded.", ex)
        End Try
    End Sub

    Private Sub DumpLFEWorker(ByRef cfg As XmlDocument)
        Try
            ' Write the LFEFile to a xml document
            Dim xmlAttr As XmlAttribute
            Dim xmlElem As XmlElement

            ' Identify the LFE file locations based on the device's ComBridge configuration
            IdentifyLFEFileLocation()

            ' Now dump all of the LFE file sections into local variables
            _ParentCommunicator.DumpMemory(False, _modStorage.Address, _lfeMemoryType, _lfeHeaderAddy, _lfeHeaderLen, _lfeHeader)

            ' Check the LFEHeaderRev Code
            Dim LFEHeaderRev As Integer = 0
            Dim CoefficientTableRev As Integer = 0
            ' The header is read and its revisions checked before the coefficient tables are
            ' fetched, so an empty or unsupported area costs one read.
            LFEHeaderRev = _lfeHeader(8)
            ' 0xFF at byte 8 means the header area was never written. This case is reported
            ' separately from an unsupported revision.
            If (LFEHeaderRev = &HFF) Then Throw New Exception("LFE data not present")
            If (LFEHeaderRev <> 1) Then Throw New Exception("LFEHeaderRev " & LFEHeaderRev & " not supported")
            CoefficientTableRev = _lfeHeader(9)
            If (CoefficientTableRev <> 1) Then Throw New Exception("CoefficientTableRev " & CoefficientTableRev & " not supported")

            ' Write the LFEFile to a xml document
            ' Create the empty object
            cfg.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?><LFE/>")

            ' Add the xmlns and schemaLocation attributes
            xmlAttr = cfg.CreateAttribute("xmlns")
            xmlAttr.Value = "http://www.ralrolor.com/schema/LFE.xsd"
            cfg.DocumentElement.SetAttributeNode(xmlAttr)
            xmlAttr = cfg.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
            xmlAttr.Value = "http://www.ralrolor.com/schema/ LFE.xsd"
            cfg.DocumentElement.SetAttributeNode(xmlAttr)

            ' Add the LFEHeaderRev and CoeffcientTableRev
            xmlElem = cfg.CreateElement("LFEHeaderRev")
            xmlElem.InnerText = LFEHeaderRev.ToString
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("CoefficientTableRev")
            xmlElem.InnerText = CoefficientTableRev.ToString
            cfg.DocumentElement.AppendChild(xmlElem)


            ' Add the physical attributes of the sensor module 
            xmlElem = cfg.CreateElement("HardwareRev")
            xmlElem.InnerText = _lfeHeader(10).ToString
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("LFESerialNumber")
            ' Each text field is 16 bytes, at the offsets LoadLFEWorker writes.
            xmlElem.InnerText = Communicator.ToAnsiStr(_lfeHeader, 24, 16)
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("LFEModelNumber")
            xmlElem.InnerText = Communicator.ToAnsiStr(_lfeHeader, 40, 16)
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("CalibrationDate")
            ' The stored MM/dd/yyyy text is parsed by CDate under the current culture and
            ' rewritten as yyyy-MM-dd.
            xmlElem.InnerText = CDate(Communicator.ToAnsiStr(_lfeHeader, 56, 16)).ToString("yyyy-MM-dd")
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("CalibrationFileName")
            xmlElem.InnerText = Communicator.ToAnsiStr(_lfeHeader, 72, 16)
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("MDTSerialNumber")
            xmlElem.InnerText = Communicator.ToAnsiStr(_lfeHeader, 88, 16)
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("FlowStandardSerialNumber")
            xmlElem.InnerText = Communicator.ToAnsiStr(_lfeHeader, 104, 16)
            cfg.DocumentElement.AppendChild(xmlElem)

            ' Read the coefficient tables
            _ParentCommunicator.DumpMemory(False, _modStorage.Address, _lfeMemoryType, _clsCoefAddy, _clsCoefLen, _clsCoef)
            _ParentCommunicator.DumpMemory(False, _modStorage.Address, _lfeMemoryType, _unvCoefAddy, _unvCoefLen, _unvCoef)
            _ParentCommunicator.DumpMemory(False, _modStorage.Address, _lfeMemoryType, _unv2CoefAddy, _unv2CoefLen, _unv2Coef)

            '
            ' **** DUMP CLASSIC (CLS) FLOW COEFFICIENTS
            xmlElem = cfg.CreateElement("ClsCoefficientCount")
            xmlElem.InnerText = _clsCoef(0).ToString
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("ClsCoefficient1")
            xmlElem.InnerText = BitConverter.ToSingle(_clsCoef, 8).ToString
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("ClsCoefficient2")
            xmlElem.InnerText = BitConverter.ToSingle(_clsCoef, 12).ToString
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("ClsCoefficient3")
            xmlElem.InnerText = BitConverter.ToSingle(_clsCoef, 16).ToString
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("ClsCoefficient4")
            xmlElem.InnerText = BitConverter.ToSingle(_clsCoef, 20).ToString
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("ClsCoefficient5")
            xmlElem.InnerText = BitConverter.ToSingle(_clsCoef, 24).ToString
            cfg.DocumentElement.AppendChild(xmlElem)

            '
            ' **** DUMP UNSHARPENED FLOW COEFFICIENTS, ORDER 1 AND 2
            xmlElem = cfg.CreateElement("UnvCoefficientCount")
            xmlElem.InnerText = _unvCoef(0).ToString
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("UnvCoefficient1")
            xmlElem.InnerText = BitConverter.ToSingle(_unvCoef, 8).ToString
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("UnvCoefficient2")
            xmlElem.InnerText = BitConverter.ToSingle(_unvCoef, 12).ToString
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("UnvCoefficient3")
            xmlElem.InnerText = BitConverter.ToSingle(_unvCoef, 16).ToString
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("UnvCoefficient4")
            xmlElem.InnerText = BitConverter.ToSingle(_unvCoef, 20).ToString
            cfg.DocumentElement.AppendChild(xmlElem)

            xmlElem = cfg.CreateElement("UnvCoefficient5")
            xmlElem.InnerText = BitConverter.ToSingle(_unvCoef, 24).ToString
            cfg.DocumentElement.AppendChild(xmlElem)

            ' Other devices may not use or require the second order unsharpened coefficients
            If (_unv2Coef(0) <> &HFF) Then

                '
                ' **** DUMP SECOND ORDER UNSHARPENED FLOW COEFFICIENTS (IF APPROPRIATE) 
                xmlElem = cfg.CreateElement("Unv2CoefficientCount")
                xmlElem.InnerText = _unv2Coef(0).ToString
                cfg.DocumentElement.AppendChild(xmlElem)

                xmlElem = cfg.CreateElement("Unv2Coefficient1")
                xmlElem.InnerText = BitConverter.ToSingle(_unv2Coef, 8).ToString
                cfg.DocumentElement.AppendChild(xmlElem)

                xmlElem = cfg.CreateElement("Unv2Coefficient2")
                xmlElem.InnerText = BitConverter.ToSingle(_unv2Coef, 12).ToString
                cfg.DocumentElement.AppendChild(xmlElem)

                xmlElem = cfg.CreateElement("Unv2Coefficient3")
                xmlElem.InnerText = BitConverter.ToSingle(_unv2Coef, 16).ToString
                cfg.DocumentElement.AppendChild(xmlElem)

                xmlElem = cfg.CreateElement("Unv2Coefficient4")
                xmlElem.InnerText = BitConverter.ToSingle(_unv2Coef, 20).ToString
                cfg.DocumentElement.AppendChild(xmlElem)

                xmlElem = cfg.CreateElement("Unv2Coefficient5")
                xmlElem.InnerText = BitConverter.ToSingle(_unv2Coef, 24).ToString
                cfg.DocumentElement.AppendChild(xmlElem)
            End If

            Dim lfeStream As MemoryStream = New MemoryStream((Encoding.UTF8.GetBytes(My.Resources.LFEXsd)))
            Dim lfeSchemaReader As XmlReader = XmlReader.Create(lfeStream)

            ' The built document is validated before returning, so a dump whose contents break
            ' the schema throws instead of producing output.
            cfg.Schemas.Add(Nothing, lfeSchemaReader)
            cfg.Validate(Nothing)

        Catch ex As Exception
            Throw New Exception("An error occurred while extracting the LFE file.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Determine the specific location of the LFE File on this device
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub IdentifyLFEFileLocation()
        ' Any dump result that is not exactly 8 bytes is rejected before the record is
        ' decoded.
        Dim arr() As Byte = {}
        Try
            ' Read the LFE_FILE_LOCATION information from EE00 at address 0x008a
            _ParentCommunicator.DumpMemory(False, ComBridgeModule.Address, _
                                           EMemoryType.EE00_MAIN, _
                                           &H8AS, 8, arr)

            ' Check the communication success
            If (arr.Length <> 8) Then Throw New Exception("Memory dump failed, unable to read full segment")
            ' A 0xFF in any of the first six bytes means the location record is unset, so the
            ' device has no LFE area. Bytes 6 and 7 are not checked.
            If (arr(0) = &HFFS) Or (arr(1) = &HFFS) Or (arr(2) = &HFFS) Or (arr(3) = &HFFS) Or (arr(4) = &HFFS) Or (arr(5) = &HFFS) Then Throw New Exception("This device does not have memory allocated for a LFE File")

            ' Record layout: byte 0 is the module class, byte 1 the module type, byte 2 the
            ' module address, byte 3 the memory type, and bytes 4-5 the header address.
            Dim ll_moduleClass As EModuleClass = CType(arr(0), EModuleClass)
            Dim ll_moduleType As EModuleType = CType(arr(1), EModuleType)
            Dim ll_moduleAddress As Integer = arr(2)
            ' The location record stores the memory type 8 below its EMemoryType value, so a
            ' stored 3 selects enum value 11.
            _lfeMemoryType = CType(arr(3) + 8, EMemoryType)
            ' Bytes 4 and 5 give the header address in the byte order BitConverter uses. Only
            ' the header address comes from the device; the coefficient table addresses keep
            ' their field values.
            _lfeHeaderAddy = BitConverter.ToUInt16(arr, 4)

            Dim foundMods As CModule()
            Dim mod1 As CModule

            ' Search for members matching our class and Type
            foundMods = SelectModules(ll_moduleClass, ll_moduleType)
            ' The type must match exactly unless the record holds UNKNOWN, and the ComBridge
            ' itself can be a candidate.
            If foundMods.Length = 0 Then Throw New Exception("Unable to find a module of class " & ll_moduleClass.ToString & " and type " & ll_moduleType.ToString)

            ' Search for members with the right address
            For Each mod1 In foundMods
                ' The first matching module by address becomes the storage module. When none
                ' matches, _modStorage keeps whatever it held before, including Nothing.
                If mod1.ModuleAddr = ll_moduleAddress Then
                    _modStorage = mod1
                    Exit For
                End If
            Next

        Catch ex As Exception
            Throw New Exception("Unable to identify LFE File location", ex)
        End Try
    End Sub

#End Region '------------------------------------------ LFE File Implementation

#End Region '------------------------------------------- non-api methods/props not to be serialized or exposed

End Class '------------------------------------------------------------ CDevice Class
