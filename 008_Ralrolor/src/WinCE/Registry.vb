Namespace WinCE
''' <summary>
''' Provides access to the remote device's 
''' registry.
''' </summary>
Friend NotInheritable Class Registry
#Region "Fields"
    Private m_parent As WinCEDevice

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Initializes the registry object.
    ''' </summary>
    ''' <param name="owner">The parent device.</param>
    Friend Sub New(ByVal owner As WinCEDevice)
        m_parent = owner
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets the root <see cref="RegistryKey" /> for the
    ''' HKEY_LOCAL_MACHINE hive.
    ''' </summary>
    Public ReadOnly Property LocalMachine() As RegistryKey
        Get
            ' Nothing is cached, so every read builds a fresh key with no subkey. That key stands
            ' for the root of the hive.
            Return New RegistryKey(m_parent, Microsoft.Win32.RegistryHive.LocalMachine)
        End Get
    End Property

    ''' <summary>
    ''' Gets the root <see cref="RegistryKey" /> for the
    ''' HKEY_CURRENT_USER hive.
    ''' </summary>
    Public ReadOnly Property CurrentUser() As RegistryKey
        Get
            ' As with LocalMachine, each read returns a new root key object and sends nothing to
            ' the device.
            Return New RegistryKey(m_parent, Microsoft.Win32.RegistryHive.CurrentUser)
        End Get
    End Property

    ''' <summary>
    ''' Gets the root <see cref="RegistryKey" /> for the
    ''' HKEY_CLASSES_ROOT hive.
    ''' </summary>
    Public ReadOnly Property ClassesRoot() As RegistryKey
        Get
            ' As with LocalMachine, each read returns a new root key object and sends nothing to
            ' the device.
            Return New RegistryKey(m_parent, Microsoft.Win32.RegistryHive.ClassesRoot)
        End Get
    End Property
#End Region

End Class
End Namespace
