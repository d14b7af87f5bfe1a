' Holds revision strings for the device's software and battery components; the constructor only
' records the owning device and leaves every revision field Nothing.
Namespace WinCE
Friend NotInheritable Class RevisionInfo
    Private m_parent As WinCEDevice
    Public BootPackageRev As String
    Public OperatingSystemRev As String
    Public FCLaunchRev As String
    Public FCHDLRev As String
    Public FC5100AppRev As String
    Public RDCSRev As String
    Public BatteryPackFirmwareRev As String
    Public BatteryPackFuelGaugeRev As String
    Public DeviceDescriptionUpdateRev As String

    Friend Sub New(ByVal owner As WinCEDevice)
        m_parent = owner
    End Sub

End Class
End Namespace
