' General helpers for a Windows Forms program, covering images, cloning, WMI, IPv4 addresses,
' controls, network and process lookups, messages to other programs' windows, enums and shell
' shortcuts. The WMI path runs from EnumWmi through _Wmi_GetStr to a WQL query; _Wmi_GetObject
' returns the results as objects and _Wmi_Get flattens them into S_WmiInfo pairs. The two nested
' classes work as a pair over one named memory-mapped area: CMemoryFile_Writer encodes each
' payload into a local buffer the size of the area and copies the whole buffer into the view,
' while CMemoryFile_Reader polls the same name on a one-shot timer, decodes the buffer and raises
' events. Writer and reader must be built with the same mode and size, and the writer must create
' the mapping before the reader's open can succeed; the reader's timer retries that open by name
' on each pass. Many helpers swallow exceptions and return an empty string, Nothing, False or 0
' instead.
Imports ZenvaLio._File
Imports ZenvaLio.Nuclex.Support.Cloning

Imports IWshRuntimeLibrary
Imports System.IO
Imports System.Management
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.IO.MemoryMappedFiles

Namespace _Misc
''' <summary>
''' As a Module, its members are shared and can be called unqualified from the rest of the project.
''' The module itself declares no fields, so its helpers keep no state between calls; only instances
''' of the nested classes carry state.
''' </summary>
Public Module modMiscellaneous

#Region "Declare"

    ''' <summary>
    ''' The Declare forms bind to the ANSI SendMessageA entry point, and Declare marshals String and
    ''' StringBuilder arguments as ANSI by default, so text exchanged through these overloads goes
    ''' through the system code page. The IntPtr and UIntPtr pairs let callers holding either handle
    ''' type use the same helpers, and the Integer lParam form serves messages that carry no
    ''' pointer, such as the length queries below.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal Handle As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal Handle As UIntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' SendMessageTimeout returns non-zero when the target handled the message within the limit and
    ''' zero on failure or timeout. The message's own reply comes back through the ByRef Result
    ''' argument, so callers test the return value first and only then read the reply from Result.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Function SendMessageTimeout(ByVal Handle As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByVal Flags As SendMessageTimeoutFlags, ByVal Milliseconds As Integer, ByRef Result As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' The StringBuilder overloads carry a buffer for the window to fill, as WM_GETTEXT and
    ''' LB_GETTEXT need: the builder's capacity is the buffer size, and the marshaller copies the
    ''' text back into the builder after the call.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal Handle As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As StringBuilder) As Integer
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal Handle As UIntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As StringBuilder) As Integer

    ''' <summary>
    ''' Timeout variant carrying a StringBuilder. _SendMessage_TextGet uses it for WM_GETTEXT and
    ''' _SendMessage_TextSet for WM_SETTEXT when a timeout is given.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Function SendMessageTimeout(ByVal Handle As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As StringBuilder, ByVal Flags As SendMessageTimeoutFlags, ByVal Milliseconds As Integer, ByRef Result As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' String overload used by the direct WM_SETTEXT path; the text only goes in, and nothing comes
    ''' back through this argument.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal Handle As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer
    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal Handle As UIntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer
    ''' <summary>
    ''' PostMessage queues the message and returns at once without waiting for the window, so its
    ''' Boolean result only says whether the message was queued.
    ''' </summary>
    Private Declare Function PostMessage Lib "user32.dll" Alias "PostMessageA" (ByVal Handle As IntPtr, ByVal wMsg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    Private Declare Function PostMessage Lib "user32.dll" Alias "PostMessageA" (ByVal Handle As IntPtr, ByVal wMsg As UInteger, ByVal wParam As IntPtr, ByVal lParam As StringBuilder) As Boolean

#End Region

#Region "Structure / Enum"

    ''' <summary>
    ''' Each member names a WMI class, and _Wmi_GetStr builds the class name by putting Win32_ in
    ''' front of it. Members take the implicit values 0, 1, 2 and so on in declaration order.
    ''' Inserting a member therefore renumbers each later one, which matters to any caller that
    ''' stores or compares the numeric value.
    ''' </summary>
    Public Enum EnumWmi
        _1394Controller
        _1394ControllerDevice
        Account
        AccountSID
        ACE
        ActionCheck
        AllocatedResource
        ApplicationCommandLine
        ApplicationService
        AssociatedBattery
        AssociatedProcessorMemory
        BaseBoard
        BaseService
        Battery
        Binary
        BindImageAction
        BIOS
        BootConfiguration
        Bus
        CacheMemory
        CDROMDrive
        CheckCheck
        CIMLogicalDeviceCIMDataFile
        ClassicCOMApplicationClasses
        ClassicCOMClass
        ClassicCOMClassSetting
        ClassicCOMClassSettings
        ClassInfoAction
        ClientApplicationSetting
        CodecFile
        COMApplication
        COMApplicationClasses
        COMApplicationSettings
        COMClass
        ComClassAutoEmulator
        ComClassEmulator
        CommandLineAccess
        ComponentCategory
        ComputerSystem
        ComputerSystemProcessor
        ComputerSystemProduct
        COMSetting
        Condition
        CreateFolderAction
        CurrentProbe
        DCOMApplication
        DCOMApplicationAccessAllowedSetting
        DCOMApplicationLaunchAllowedSetting
        DCOMApplicationSetting
        DependentService
        Desktop
        DesktopMonitor
        DeviceBus
        DeviceMemoryAddress
        DeviceSettings
        Directory
        DirectorySpecification
        DiskDrive
        DiskDriveToDiskPartition
        DiskPartition
        DisplayConfiguration
        DisplayControllerConfiguration
        DMAChannel
        DriverVXD
        DuplicateFileAction
        Environment
        EnvironmentSpecification
        ExtensionInfoAction
        Fan
        FileSpecification
        FloppyController
        FloppyDrive
        FontInfoAction
        Group
        GroupUser
        HeatPipe
        IDEController
        IDEControllerDevice
        ImplementedCategory
        InfraredDevice
        IniFileSpecification
        InstalledSoftwareElement
        IRQResource
        Keyboard
        LaunchCondition
        LoadOrderGroup
        LoadOrderGroupServiceDependencies
        LoadOrderGroupServiceMembers
        LogicalDisk
        LogicalDiskRootDirectory
        LogicalDiskToPartition
        LogicalFileAccess
        LogicalFileAuditing
        LogicalFileGroup
        LogicalFileOwner
        LogicalFileSecuritySetting
        LogicalMemoryConfiguration
        LogicalProgramGroup
        LogicalProgramGroupDirectory
        LogicalProgramGroupItem
        LogicalProgramGroupItemDataFile
        LogicalShareAccess
        LogicalShareAuditing
        LogicalShareSecuritySetting
        ManagedSystemElementResource
        MemoryArray
        MemoryArrayLocation
        MemoryDevice
        MemoryDeviceArray
        MemoryDeviceLocation
        MethodParameterClass
        MIMEInfoAction
        MotherboardDevice
        MoveFileAction
        MSIResource
        NetworkAdapter
        NetworkAdapterConfiguration
        NetworkAdapterSetting
        NetworkClient
        NetworkConnection
        NetworkLoginProfile
        NetworkProtocol
        NTEventlogFile
        NTLogEvent
        NTLogEventComputer
        NTLogEventLog
        NTLogEventUser
        ODBCAttribute
        ODBCDataSourceAttribute
        ODBCDataSourceSpecification
        ODBCDriverAttribute
        ODBCDriverSoftwareElement
        ODBCDriverSpecification
        ODBCSourceAttribute
        ODBCTranslatorSpecification
        OnBoardDevice
        OperatingSystem
        OperatingSystemQFE
        OSRecoveryConfiguration
        PageFile
        PageFileElementSetting
        PageFileSetting
        PageFileUsage
        ParallelPort
        Patch
        PatchFile
        PatchPackage
        PCMCIAController
        Perf
        PerfRawData
        PerfRawData_ASP_ActiveServerPages
        PerfRawData_ASPNET_114322_ASPNETAppsv114322
        PerfRawData_ASPNET_114322_ASPNETv114322
        PerfRawData_ASPNET_ASPNET
        PerfRawData_ASPNET_ASPNETApplications
        PerfRawData_IAS_IASAccountingClients
        PerfRawData_IAS_IASAccountingServer
        PerfRawData_IAS_IASAuthenticationClients
        PerfRawData_IAS_IASAuthenticationServer
        PerfRawData_InetInfo_InternetInformationServicesGlobal
        PerfRawData_MSDTC_DistributedTransactionCoordinator
        PerfRawData_MSFTPSVC_FTPService
        PerfRawData_MSSQLSERVER_SQLServerAccessMethods
        PerfRawData_MSSQLSERVER_SQLServerBackupDevice
        PerfRawData_MSSQLSERVER_SQLServerBufferManager
        PerfRawData_MSSQLSERVER_SQLServerBufferPartition
        PerfRawData_MSSQLSERVER_SQLServerCacheManager
        PerfRawData_MSSQLSERVER_SQLServerDatabases
        PerfRawData_MSSQLSERVER_SQLServerGeneralStatistics
        PerfRawData_MSSQLSERVER_SQLServerLatches
        PerfRawData_MSSQLSERVER_SQLServerLocks
        PerfRawData_MSSQLSERVER_SQLServerMemoryManager
        PerfRawData_MSSQLSERVER_SQLServerReplicationAgents
        PerfRawData_MSSQLSERVER_SQLServerReplicationDist
        PerfRawData_MSSQLSERVER_SQLServerReplicationLogreader
        PerfRawData_MSSQLSERVER_SQLServerReplicationMerge
        PerfRawData_MSSQLSERVER_SQLServerReplicationSnapshot
        PerfRawData_MSSQLSERVER_SQLServerSQLStatistics
        PerfRawData_MSSQLSERVER_SQLServerUserSettable
        PerfRawData_NETFramework_NETCLRExceptions
        PerfRawData_NETFramework_NETCLRInterop
        PerfRawData_NETFramework_NETCLRJit
        PerfRawData_NETFramework_NETCLRLoading
        PerfRawData_NETFramework_NETCLRLocksAndThreads
        PerfRawData_NETFramework_NETCLRMemory
        PerfRawData_NETFramework_NETCLRRemoting
        PerfRawData_NETFramework_NETCLRSecurity
        PerfRawData_Outlook_Outlook
        PerfRawData_PerfDisk_PhysicalDisk
        PerfRawData_PerfNet_Browser
        PerfRawData_PerfNet_Redirector
        PerfRawData_PerfNet_Server
        PerfRawData_PerfNet_ServerWorkQueues
        PerfRawData_PerfOS_Cache
        PerfRawData_PerfOS_Memory
        PerfRawData_PerfOS_Objects
        PerfRawData_PerfOS_PagingFile
        PerfRawData_PerfOS_Processor
        PerfRawData_PerfOS_System
        PerfRawData_PerfProc_FullImage_Costly
        PerfRawData_PerfProc_Image_Costly
        PerfRawData_PerfProc_JobObject
        PerfRawData_PerfProc_JobObjectDetails
        PerfRawData_PerfProc_Process
        PerfRawData_PerfProc_ProcessAddressSpace_Costly
        PerfRawData_PerfProc_Thread
        PerfRawData_PerfProc_ThreadDetails_Costly
        PerfRawData_RemoteAccess_RASPort
        PerfRawData_RemoteAccess_RASTotal
        PerfRawData_RSVP_ACSPerRSVPService
        PerfRawData_Spooler_PrintQueue
        PerfRawData_TapiSrv_Telephony
        PerfRawData_Tcpip_ICMP
        PerfRawData_Tcpip_IP
        PerfRawData_Tcpip_NBTConnection
        PerfRawData_Tcpip_NetworkInterface
        PerfRawData_Tcpip_TCP
        PerfRawData_Tcpip_UDP
        PerfRawData_W3SVC_WebService
        PhysicalMemory
        PhysicalMemoryArray
        PhysicalMemoryLocation
        PNPAllocatedResource
        PnPDevice
        PnPEntity
        PointingDevice
        PortableBattery
        PortConnector
        PortResource
        POTSModem
        POTSModemToSerialPort
        PowerManagementEvent
        Printer
        PrinterConfiguration
        PrinterController
        PrinterDriverDll
        PrinterSetting
        PrinterShare
        PrintJob
        PrivilegesStatus
        Process
        Processor
        ProcessStartup
        Product
        ProductCheck
        ProductResource
        ProductSoftwareFeatures
        ProgIDSpecification
        ProgramGroup
        ProgramGroupContents
        ProgramGroupOrItem
        [Property]
        ProtocolBinding
        PublishComponentAction
        QuickFixEngineering
        Refrigeration
        Registry
        RegistryAction
        RemoveFileAction
        RemoveIniAction
        ReserveCost
        ScheduledJob
        SCSIController
        SCSIControllerDevice
        SecurityDescriptor
        SecuritySetting
        SecuritySettingAccess
        SecuritySettingAuditing
        SecuritySettingGroup
        SecuritySettingOfLogicalFile
        SecuritySettingOfLogicalShare
        SecuritySettingOfObject
        SecuritySettingOwner
        SelfRegModuleAction
        SerialPort
        SerialPortConfiguration
        SerialPortSetting
        Service
        ServiceControl
        ServiceSpecification
        ServiceSpecificationService
        SettingCheck
        Share
        ShareToDirectory
        ShortcutAction
        ShortcutFile
        ShortcutSAP
        [SID]
        SMBIOSMemory
        SoftwareElement
        SoftwareElementAction
        SoftwareElementCheck
        SoftwareElementCondition
        SoftwareElementResource
        SoftwareFeature
        SoftwareFeatureAction
        SoftwareFeatureCheck
        SoftwareFeatureParent
        SoftwareFeatureSoftwareElements
        SoundDevice
        StartupCommand
        SubDirectory
        SystemAccount
        SystemBIOS
        SystemBootConfiguration
        SystemDesktop
        SystemDevices
        SystemDriver
        SystemDriverPNPEntity
        SystemEnclosure
        SystemLoadOrderGroups
        SystemLogicalMemoryConfiguration
        SystemMemoryResource
        SystemNetworkConnections
        SystemOperatingSystem
        SystemPartitions
        SystemProcesses
        SystemProgramGroups
        SystemResources
        SystemServices
        SystemSetting
        SystemSlot
        SystemSystemDriver
        SystemTimeZone
        SystemUsers
        TapeDrive
        TemperatureProbe
        Thread
        TimeZone
        Trustee
        TypeLibraryAction
        UninterruptiblePowerSupply
        USBController
        USBControllerDevice
        UserAccount
        UserDesktop
        VideoConfiguration
        VideoController
        VideoSettings
        VoltageProbe
        WMIElementSetting
        WMISetting
    End Enum

    ''' <summary>
    ''' One WMI property as text. _Wmi_Get emits one of these for each property of each returned
    ''' object, with Value empty when WMI reports no value.
    ''' </summary>
    Public Structure S_WmiInfo
        Dim Name As String
        Dim Value As String
    End Structure

    ''' <summary>
    ''' Flags for SendMessageTimeout. The helpers here only pass SMTO_NORMAL, which leaves the
    ''' calling thread free to handle other requests while it waits.
    ''' </summary>
    Public Enum SendMessageTimeoutFlags As Integer
        SMTO_NORMAL = &H0
        SMTO_BLOCK = &H1
        SMTO_ABORTIFHUNG = &H2
        SMTO_NOTIMEOUTIFNOTHUNG = &H8
    End Enum

#End Region

#Region "Image"

    ''' <summary>
    ''' Shorthand for the two-argument overload with the existence check turned on.
    ''' </summary>
    Public Function _Image_Load(ByVal Filename As String) As Image
        Return _Image_Load(Filename, True)
    End Function

    ''' <summary>
    ''' Returns Nothing for a null or empty path, when the existence check reports the file missing,
    ''' or when opening, copying or decoding throws, so callers must check the result. With
    ''' bCheckExist False the check is skipped, and a missing file makes the FileStream constructor
    ''' throw, which the Try turns into Nothing.
    ''' </summary>
    Public Function _Image_Load(ByVal Filename As String, ByVal bCheckExist As Boolean) As Image
        Dim oFile As FileStream = Nothing
        Dim oReturn As Image = Nothing
        Dim bExist As Boolean

        If Not String.IsNullOrEmpty(Filename) Then
            If bCheckExist Then
                ' _Exist here resolves to the helper brought in by the imports. The members with
                ' the same name in the nested memory-file classes are instance members of those
                ' classes and are not in scope here.
                bExist = _Exist(Filename)
            Else
                bExist = True
            End If
            If bExist Then
                ' The file is opened read-only with FileShare.ReadWrite, so a file that another
                ' process holds open for writing can still be loaded.
                Try
                    ' The image reads its stream for as long as it lives, so it gets its own copy in
                    ' memory and the file is closed below.
                    oFile = New FileStream(Filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Dim oMemory As New MemoryStream
                    oFile.CopyTo(oMemory)
                    oReturn = Image.FromStream(oMemory)
                Catch ex As Exception

                End Try
                ' Runs whether decoding succeeded or threw, so a failed decode does not leave the
                ' file open. The null check covers the case where the FileStream constructor
                ' itself failed and there is nothing to close.
                If Not oFile Is Nothing Then
                    Try
                        oFile.Close()
                    Catch ex As Exception

                    End Try
                    oFile.Dispose()
                End If
                oFile = Nothing
            End If
        End If

        Return oReturn
    End Function

#End Region

#Region "Clone"

    ''' <summary>
    ''' Returns a deep copy made by the cloning library's expression-tree cloner, which copies
    ''' fields. Objects reached through fields are copied too, rather than shared with obj.
    ''' </summary>
    Public Function _Clone(Of T)(ByVal obj As T) As T
        Return ExpressionTreeCloner.DeepFieldClone(obj)
    End Function

#End Region

#Region "Percentage"

    ''' <summary>
    ''' Value is widened to Double before it is multiplied, so Value * 100 cannot overflow Long. The
    ''' result is capped at 100 but has no lower bound, so a negative Value gives a negative
    ''' percentage. Example: 30 of 120 gives 3000 / 120 = 25, and 150 of 120 gives 125, which is
    ''' capped to 100. A MaxValue of 0 divides by zero in floating point: a positive Value gives
    ''' infinity, which is capped to 100, while a Value of 0 gives NaN, and Math.Min passes NaN
    ''' through.
    ''' </summary>
    Public Function _Percentage_Calculate(ByVal Value As Long, ByVal MaxValue As Long) As Single
        Return Math.Min(Value * 100.0R / MaxValue, 100.0R)
    End Function

#End Region

#Region "MyDocument"

    ''' <summary>
    ''' oObj is late bound, so any object with a Cursor property works, and a missing property fails
    ''' only at run time. The return value tells whether the cursor was already the wait cursor
    ''' before this call, which lets a nested caller see that an outer caller set it. Passing False
    ''' always sets the default cursor, not the cursor that was there before.
    ''' </summary>
    Public Function _Mouse_WaitCursor(ByVal oObj As Object, ByVal bWait As Boolean) As Boolean
        _Mouse_WaitCursor = oObj.Cursor.Equals(Cursors.WaitCursor)
        If bWait Then
            oObj.Cursor = Cursors.WaitCursor
        Else
            oObj.Cursor = Cursors.Default
        End If
    End Function

#End Region

#Region "WMI"

    ''' <summary>
    ''' Maps each enum member to its WMI class name, which is the member name with Win32_ in front:
    ''' BIOS gives Win32_BIOS and Property gives Win32_Property. A value outside the mapped members,
    ''' such as an integer cast to EnumWmi, falls to Case Else and yields an empty string.
    ''' _Wmi_GetObject and _Wmi_Get treat that empty string as nothing to query.
    ''' </summary>
    Public Function _Wmi_GetStr(ByVal Type As EnumWmi) As String
        Dim sWmiClass As String = String.Empty

        Select Case Type
            Case EnumWmi._1394Controller
                sWmiClass = "Win32_1394Controller"
            Case EnumWmi._1394ControllerDevice
                sWmiClass = "Win32_1394ControllerDevice"
            Case EnumWmi.Account
                sWmiClass = "Win32_Account"
            Case EnumWmi.AccountSID
                sWmiClass = "Win32_AccountSID"
            Case EnumWmi.ACE
                sWmiClass = "Win32_ACE"
            Case EnumWmi.ActionCheck
                sWmiClass = "Win32_ActionCheck"
            Case EnumWmi.AllocatedResource
                sWmiClass = "Win32_AllocatedResource"
            Case EnumWmi.ApplicationCommandLine
                sWmiClass = "Win32_ApplicationCommandLine"
            Case EnumWmi.ApplicationService
                sWmiClass = "Win32_ApplicationService"
            Case EnumWmi.AssociatedBattery
                sWmiClass = "Win32_AssociatedBattery"
            Case EnumWmi.AssociatedProcessorMemory
                sWmiClass = "Win32_AssociatedProcessorMemory"
            Case EnumWmi.BaseBoard
                sWmiClass = "Win32_BaseBoard"
            Case EnumWmi.BaseService
                sWmiClass = "Win32_BaseService"
            Case EnumWmi.Battery
                sWmiClass = "Win32_Battery"
            Case EnumWmi.Binary
                sWmiClass = "Win32_Binary"
            Case EnumWmi.BindImageAction
                sWmiClass = "Win32_BindImageAction"
            Case EnumWmi.BIOS
                sWmiClass = "Win32_BIOS"
            Case EnumWmi.BootConfiguration
                sWmiClass = "Win32_BootConfiguration"
            Case EnumWmi.Bus
                sWmiClass = "Win32_Bus"
            Case EnumWmi.CacheMemory
                sWmiClass = "Win32_CacheMemory"
            Case EnumWmi.CDROMDrive
                sWmiClass = "Win32_CDROMDrive"
            Case EnumWmi.CheckCheck
                sWmiClass = "Win32_CheckCheck"
            Case EnumWmi.CIMLogicalDeviceCIMDataFile
                sWmiClass = "Win32_CIMLogicalDeviceCIMDataFile"
            Case EnumWmi.ClassicCOMApplicationClasses
                sWmiClass = "Win32_ClassicCOMApplicationClasses"
            Case EnumWmi.ClassicCOMClass
                sWmiClass = "Win32_ClassicCOMClass"
            Case EnumWmi.ClassicCOMClassSetting
                sWmiClass = "Win32_ClassicCOMClassSetting"
            Case EnumWmi.ClassicCOMClassSettings
                sWmiClass = "Win32_ClassicCOMClassSettings"
            Case EnumWmi.ClassInfoAction
                sWmiClass = "Win32_ClassInfoAction"
            Case EnumWmi.ClientApplicationSetting
                sWmiClass = "Win32_ClientApplicationSetting"
            Case EnumWmi.CodecFile
                sWmiClass = "Win32_CodecFile"
            Case EnumWmi.COMApplication
                sWmiClass = "Win32_COMApplication"
            Case EnumWmi.COMApplicationClasses
                sWmiClass = "Win32_COMApplicationClasses"
            Case EnumWmi.COMApplicationSettings
                sWmiClass = "Win32_COMApplicationSettings"
            Case EnumWmi.COMClass
                sWmiClass = "Win32_COMClass"
            Case EnumWmi.ComClassAutoEmulator
                sWmiClass = "Win32_ComClassAutoEmulator"
            Case EnumWmi.ComClassEmulator
                sWmiClass = "Win32_ComClassEmulator"
            Case EnumWmi.CommandLineAccess
                sWmiClass = "Win32_CommandLineAccess"
            Case EnumWmi.ComponentCategory
                sWmiClass = "Win32_ComponentCategory"
            Case EnumWmi.ComputerSystem
                sWmiClass = "Win32_ComputerSystem"
            Case EnumWmi.ComputerSystemProcessor
                sWmiClass = "Win32_ComputerSystemProcessor"
            Case EnumWmi.ComputerSystemProduct
                sWmiClass = "Win32_ComputerSystemProduct"
            Case EnumWmi.COMSetting
                sWmiClass = "Win32_COMSetting"
            Case EnumWmi.Condition
                sWmiClass = "Win32_Condition"
            Case EnumWmi.CreateFolderAction
                sWmiClass = "Win32_CreateFolderAction"
            Case EnumWmi.CurrentProbe
                sWmiClass = "Win32_CurrentProbe"
            Case EnumWmi.DCOMApplication
                sWmiClass = "Win32_DCOMApplication"
            Case EnumWmi.DCOMApplicationAccessAllowedSetting
                sWmiClass = "Win32_DCOMApplicationAccessAllowedSetting"
            Case EnumWmi.DCOMApplicationLaunchAllowedSetting
                sWmiClass = "Win32_DCOMApplicationLaunchAllowedSetting"
            Case EnumWmi.DCOMApplicationSetting
                sWmiClass = "Win32_DCOMApplicationSetting"
            Case EnumWmi.DependentService
                sWmiClass = "Win32_DependentService"
            Case EnumWmi.Desktop
                sWmiClass = "Win32_Desktop"
            Case EnumWmi.DesktopMonitor
                sWmiClass = "Win32_DesktopMonitor"
            Case EnumWmi.DeviceBus
                sWmiClass = "Win32_DeviceBus"
            Case EnumWmi.DeviceMemoryAddress
                sWmiClass = "Win32_DeviceMemoryAddress"
            Case EnumWmi.DeviceSettings
                sWmiClass = "Win32_DeviceSettings"
            Case EnumWmi.Directory
                sWmiClass = "Win32_Directory"
            Case EnumWmi.DirectorySpecification
                sWmiClass = "Win32_DirectorySpecification"
            Case EnumWmi.DiskDrive
                sWmiClass = "Win32_DiskDrive"
            Case EnumWmi.DiskDriveToDiskPartition
                sWmiClass = "Win32_DiskDriveToDiskPartition"
            Case EnumWmi.DiskPartition
                sWmiClass = "Win32_DiskPartition"
            Case EnumWmi.DisplayConfiguration
                sWmiClass = "Win32_DisplayConfiguration"
            Case EnumWmi.DisplayControllerConfiguration
                sWmiClass = "Win32_DisplayControllerConfiguration"
            Case EnumWmi.DMAChannel
                sWmiClass = "Win32_DMAChannel"
            Case EnumWmi.DriverVXD
                sWmiClass = "Win32_DriverVXD"
            Case EnumWmi.DuplicateFileAction
                sWmiClass = "Win32_DuplicateFileAction"
            Case EnumWmi.Environment
                sWmiClass = "Win32_Environment"
            Case EnumWmi.EnvironmentSpecification
                sWmiClass = "Win32_EnvironmentSpecification"
            Case EnumWmi.ExtensionInfoAction
                sWmiClass = "Win32_ExtensionInfoAction"
            Case EnumWmi.Fan
                sWmiClass = "Win32_Fan"
            Case EnumWmi.FileSpecification
                sWmiClass = "Win32_FileSpecification"
            Case EnumWmi.FloppyController
                sWmiClass = "Win32_FloppyController"
            Case EnumWmi.FloppyDrive
                sWmiClass = "Win32_FloppyDrive"
            Case EnumWmi.FontInfoAction
                sWmiClass = "Win32_FontInfoAction"
            Case EnumWmi.Group
                sWmiClass = "Win32_Group"
            Case EnumWmi.GroupUser
                sWmiClass = "Win32_GroupUser"
            Case EnumWmi.HeatPipe
                sWmiClass = "Win32_HeatPipe"
            Case EnumWmi.IDEController
                sWmiClass = "Win32_IDEController"
            Case EnumWmi.IDEControllerDevice
                sWmiClass = "Win32_IDEControllerDevice"
            Case EnumWmi.ImplementedCategory
                sWmiClass = "Win32_ImplementedCategory"
            Case EnumWmi.InfraredDevice
                sWmiClass = "Win32_InfraredDevice"
            Case EnumWmi.IniFileSpecification
                sWmiClass = "Win32_IniFileSpecification"
            Case EnumWmi.InstalledSoftwareElement
                sWmiClass = "Win32_InstalledSoftwareElement"
            Case EnumWmi.IRQResource
                sWmiClass = "Win32_IRQResource"
            Case EnumWmi.Keyboard
                sWmiClass = "Win32_Keyboard"
            Case EnumWmi.LaunchCondition
                sWmiClass = "Win32_LaunchCondition"
            Case EnumWmi.LoadOrderGroup
                sWmiClass = "Win32_LoadOrderGroup"
            Case EnumWmi.LoadOrderGroupServiceDependencies
                sWmiClass = "Win32_LoadOrderGroupServiceDependencies"
            Case EnumWmi.LoadOrderGroupServiceMembers
                sWmiClass = "Win32_LoadOrderGroupServiceMembers"
            Case EnumWmi.LogicalDisk
                sWmiClass = "Win32_LogicalDisk"
            Case EnumWmi.LogicalDiskRootDirectory
                sWmiClass = "Win32_LogicalDiskRootDirectory"
            Case EnumWmi.LogicalDiskToPartition
                sWmiClass = "Win32_LogicalDiskToPartition"
            Case EnumWmi.LogicalFileAccess
                sWmiClass = "Win32_LogicalFileAccess"
            Case EnumWmi.LogicalFileAuditing
                sWmiClass = "Win32_LogicalFileAuditing"
            Case EnumWmi.LogicalFileGroup
                sWmiClass = "Win32_LogicalFileGroup"
            Case EnumWmi.LogicalFileOwner
                sWmiClass = "Win32_LogicalFileOwner"
            Case EnumWmi.LogicalFileSecuritySetting
                sWmiClass = "Win32_LogicalFileSecuritySetting"
            Case EnumWmi.LogicalMemoryConfiguration
                sWmiClass = "Win32_LogicalMemoryConfiguration"
            Case EnumWmi.LogicalProgramGroup
                sWmiClass = "Win32_LogicalProgramGroup"
            Case EnumWmi.LogicalProgramGroupDirectory
                sWmiClass = "Win32_LogicalProgramGroupDirectory"
            Case EnumWmi.LogicalProgramGroupItem
                sWmiClass = "Win32_LogicalProgramGroupItem"
            Case EnumWmi.LogicalProgramGroupItemDataFile
                sWmiClass = "Win32_LogicalProgramGroupItemDataFile"
            Case EnumWmi.LogicalShareAccess
                sWmiClass = "Win32_LogicalShareAccess"
            Case EnumWmi.LogicalShareAuditing
                sWmiClass = "Win32_LogicalShareAuditing"
            Case EnumWmi.LogicalShareSecuritySetting
                sWmiClass = "Win32_LogicalShareSecuritySetting"
            Case EnumWmi.ManagedSystemElementResource
                sWmiClass = "Win32_ManagedSystemElementResource"
            Case EnumWmi.MemoryArray
                sWmiClass = "Win32_MemoryArray"
            Case EnumWmi.MemoryArrayLocation
                sWmiClass = "Win32_MemoryArrayLocation"
            Case EnumWmi.MemoryDevice
                sWmiClass = "Win32_MemoryDevice"
            Case EnumWmi.MemoryDeviceArray
                sWmiClass = "Win32_MemoryDeviceArray"
            Case EnumWmi.MemoryDeviceLocation
                sWmiClass = "Win32_MemoryDeviceLocation"
            Case EnumWmi.MethodParameterClass
                sWmiClass = "Win32_MethodParameterClass"
            Case EnumWmi.MIMEInfoAction
                sWmiClass = "Win32_MIMEInfoAction"
            Case EnumWmi.MotherboardDevice
                sWmiClass = "Win32_MotherboardDevice"
            Case EnumWmi.MoveFileAction
                sWmiClass = "Win32_MoveFileAction"
            Case EnumWmi.MSIResource
                sWmiClass = "Win32_MSIResource"
            Case EnumWmi.NetworkAdapter
                sWmiClass = "Win32_NetworkAdapter"
            Case EnumWmi.NetworkAdapterConfiguration
                sWmiClass = "Win32_NetworkAdapterConfiguration"
            Case EnumWmi.NetworkAdapterSetting
                sWmiClass = "Win32_NetworkAdapterSetting"
            Case EnumWmi.NetworkClient
                sWmiClass = "Win32_NetworkClient"
            Case EnumWmi.NetworkConnection
                sWmiClass = "Win32_NetworkConnection"
            Case EnumWmi.NetworkLoginProfile
                sWmiClass = "Win32_NetworkLoginProfile"
            Case EnumWmi.NetworkProtocol
                sWmiClass = "Win32_NetworkProtocol"
            Case EnumWmi.NTEventlogFile
                sWmiClass = "Win32_NTEventlogFile"
            Case EnumWmi.NTLogEvent
                sWmiClass = "Win32_NTLogEvent"
            Case EnumWmi.NTLogEventComputer
                sWmiClass = "Win32_NTLogEventComputer"
            Case EnumWmi.NTLogEventLog
                sWmiClass = "Win32_NTLogEventLog"
            Case EnumWmi.NTLogEventUser
                sWmiClass = "Win32_NTLogEventUser"
            Case EnumWmi.ODBCAttribute
                sWmiClass = "Win32_ODBCAttribute"
            Case EnumWmi.ODBCDataSourceAttribute
                sWmiClass = "Win32_ODBCDataSourceAttribute"
            Case EnumWmi.ODBCDataSourceSpecification
                sWmiClass = "Win32_ODBCDataSourceSpecification"
            Case EnumWmi.ODBCDriverAttribute
                sWmiClass = "Win32_ODBCDriverAttribute"
            Case EnumWmi.ODBCDriverSoftwareElement
                sWmiClass = "Win32_ODBCDriverSoftwareElement"
            Case EnumWmi.ODBCDriverSpecification
                sWmiClass = "Win32_ODBCDriverSpecification"
            Case EnumWmi.ODBCSourceAttribute
                sWmiClass = "Win32_ODBCSourceAttribute"
            Case EnumWmi.ODBCTranslatorSpecification
                sWmiClass = "Win32_ODBCTranslatorSpecification"
            Case EnumWmi.OnBoardDevice
                sWmiClass = "Win32_OnBoardDevice"
            Case EnumWmi.OperatingSystem
                sWmiClass = "Win32_OperatingSystem"
            Case EnumWmi.OperatingSystemQFE
                sWmiClass = "Win32_OperatingSystemQFE"
            Case EnumWmi.OSRecoveryConfiguration
                sWmiClass = "Win32_OSRecoveryConfiguration"
            Case EnumWmi.PageFile
                sWmiClass = "Win32_PageFile"
            Case EnumWmi.PageFileElementSetting
                sWmiClass = "Win32_PageFileElementSetting"
            Case EnumWmi.PageFileSetting
                sWmiClass = "Win32_PageFileSetting"
            Case EnumWmi.PageFileUsage
                sWmiClass = "Win32_PageFileUsage"
            Case EnumWmi.ParallelPort
                sWmiClass = "Win32_ParallelPort"
            Case EnumWmi.Patch
                sWmiClass = "Win32_Patch"
            Case EnumWmi.PatchFile
                sWmiClass = "Win32_PatchFile"
            Case EnumWmi.PatchPackage
                sWmiClass = "Win32_PatchPackage"
            Case EnumWmi.PCMCIAController
                sWmiClass = "Win32_PCMCIAController"
            Case EnumWmi.Perf
                sWmiClass = "Win32_Perf"
            Case EnumWmi.PerfRawData
                sWmiClass = "Win32_PerfRawData"
            Case EnumWmi.PerfRawData_ASP_ActiveServerPages
                sWmiClass = "Win32_PerfRawData_ASP_ActiveServerPages"
            Case EnumWmi.PerfRawData_ASPNET_114322_ASPNETAppsv114322
                sWmiClass = "Win32_PerfRawData_ASPNET_114322_ASPNETAppsv114322"
            Case EnumWmi.PerfRawData_ASPNET_114322_ASPNETv114322
                sWmiClass = "Win32_PerfRawData_ASPNET_114322_ASPNETv114322"
            Case EnumWmi.PerfRawData_ASPNET_ASPNET
                sWmiClass = "Win32_PerfRawData_ASPNET_ASPNET"
            Case EnumWmi.PerfRawData_ASPNET_ASPNETApplications
                sWmiClass = "Win32_PerfRawData_ASPNET_ASPNETApplications"
            Case EnumWmi.PerfRawData_IAS_IASAccountingClients
                sWmiClass = "Win32_PerfRawData_IAS_IASAccountingClients"
            Case EnumWmi.PerfRawData_IAS_IASAccountingServer
                sWmiClass = "Win32_PerfRawData_IAS_IASAccountingServer"
            Case EnumWmi.PerfRawData_IAS_IASAuthenticationClients
                sWmiClass = "Win32_PerfRawData_IAS_IASAuthenticationClients"
            Case EnumWmi.PerfRawData_IAS_IASAuthenticationServer
                sWmiClass = "Win32_PerfRawData_IAS_IASAuthenticationServer"
            Case EnumWmi.PerfRawData_InetInfo_InternetInformationServicesGlobal
                sWmiClass = "Win32_PerfRawData_InetInfo_InternetInformationServicesGlobal"
            Case EnumWmi.PerfRawData_MSDTC_DistributedTransactionCoordinator
                sWmiClass = "Win32_PerfRawData_MSDTC_DistributedTransactionCoordinator"
            Case EnumWmi.PerfRawData_MSFTPSVC_FTPService
                sWmiClass = "Win32_PerfRawData_MSFTPSVC_FTPService"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerAccessMethods
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerAccessMethods"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerBackupDevice
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerBackupDevice"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerBufferManager
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerBufferManager"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerBufferPartition
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerBufferPartition"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerCacheManager
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerCacheManager"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerDatabases
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerDatabases"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerGeneralStatistics
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerGeneralStatistics"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerLatches
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerLatches"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerLocks
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerLocks"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerMemoryManager
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerMemoryManager"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerReplicationAgents
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerReplicationAgents"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerReplicationDist
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerReplicationDist"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerReplicationLogreader
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerReplicationLogreader"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerReplicationMerge
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerReplicationMerge"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerReplicationSnapshot
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerReplicationSnapshot"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerSQLStatistics
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerSQLStatistics"
            Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerUserSettable
                sWmiClass = "Win32_PerfRawData_MSSQLSERVER_SQLServerUserSettable"
            Case EnumWmi.PerfRawData_NETFramework_NETCLRExceptions
                sWmiClass = "Win32_PerfRawData_NETFramework_NETCLRExceptions"
            Case EnumWmi.PerfRawData_NETFramework_NETCLRInterop
                sWmiClass = "Win32_PerfRawData_NETFramework_NETCLRInterop"
            Case EnumWmi.PerfRawData_NETFramework_NETCLRJit
                sWmiClass = "Win32_PerfRawData_NETFramework_NETCLRJit"
            Case EnumWmi.PerfRawData_NETFramework_NETCLRLoading
                sWmiClass = "Win32_PerfRawData_NETFramework_NETCLRLoading"
            Case EnumWmi.PerfRawData_NETFramework_NETCLRLocksAndThreads
                sWmiClass = "Win32_PerfRawData_NETFramework_NETCLRLocksAndThreads"
            Case EnumWmi.PerfRawData_NETFramework_NETCLRMemory
                sWmiClass = "Win32_PerfRawData_NETFramework_NETCLRMemory"
            Case EnumWmi.PerfRawData_NETFramework_NETCLRRemoting
                sWmiClass = "Win32_PerfRawData_NETFramework_NETCLRRemoting"
            Case EnumWmi.PerfRawData_NETFramework_NETCLRSecurity
                sWmiClass = "Win32_PerfRawData_NETFramework_NETCLRSecurity"
            Case EnumWmi.PerfRawData_Outlook_Outlook
                sWmiClass = "Win32_PerfRawData_Outlook_Outlook"
            Case EnumWmi.PerfRawData_PerfDisk_PhysicalDisk
                sWmiClass = "Win32_PerfRawData_PerfDisk_PhysicalDisk"
            Case EnumWmi.PerfRawData_PerfNet_Browser
                sWmiClass = "Win32_PerfRawData_PerfNet_Browser"
            Case EnumWmi.PerfRawData_PerfNet_Redirector
                sWmiClass = "Win32_PerfRawData_PerfNet_Redirector"
            Case EnumWmi.PerfRawData_PerfNet_Server
                sWmiClass = "Win32_PerfRawData_PerfNet_Server"
            Case EnumWmi.PerfRawData_PerfNet_ServerWorkQueues
                sWmiClass = "Win32_PerfRawData_PerfNet_ServerWorkQueues"
            Case EnumWmi.PerfRawData_PerfOS_Cache
                sWmiClass = "Win32_PerfRawData_PerfOS_Cache"
            Case EnumWmi.PerfRawData_PerfOS_Memory
                sWmiClass = "Win32_PerfRawData_PerfOS_Memory"
            Case EnumWmi.PerfRawData_PerfOS_Objects
                sWmiClass = "Win32_PerfRawData_PerfOS_Objects"
            Case EnumWmi.PerfRawData_PerfOS_PagingFile
                sWmiClass = "Win32_PerfRawData_PerfOS_PagingFile"
            Case EnumWmi.PerfRawData_PerfOS_Processor
                sWmiClass = "Win32_PerfRawData_PerfOS_Processor"
            Case EnumWmi.PerfRawData_PerfOS_System
                sWmiClass = "Win32_PerfRawData_PerfOS_System"
            Case EnumWmi.PerfRawData_PerfProc_FullImage_Costly
                sWmiClass = "Win32_PerfRawData_PerfProc_FullImage_Costly"
            Case EnumWmi.PerfRawData_PerfProc_Image_Costly
                sWmiClass = "Win32_PerfRawData_PerfProc_Image_Costly"
            Case EnumWmi.PerfRawData_PerfProc_JobObject
                sWmiClass = "Win32_PerfRawData_PerfProc_JobObject"
            Case EnumWmi.PerfRawData_PerfProc_JobObjectDetails
                sWmiClass = "Win32_PerfRawData_PerfProc_JobObjectDetails"
            Case EnumWmi.PerfRawData_PerfProc_Process
                sWmiClass = "Win32_PerfRawData_PerfProc_Process"
            Case EnumWmi.PerfRawData_PerfProc_ProcessAddressSpace_Costly
                sWmiClass = "Win32_PerfRawData_PerfProc_ProcessAddressSpace_Costly"
            Case EnumWmi.PerfRawData_PerfProc_Thread
                sWmiClass = "Win32_PerfRawData_PerfProc_Thread"
            Case EnumWmi.PerfRawData_PerfProc_ThreadDetails_Costly
                sWmiClass = "Win32_PerfRawData_PerfProc_ThreadDetails_Costly"
            Case EnumWmi.PerfRawData_RemoteAccess_RASPort
                sWmiClass = "Win32_PerfRawData_RemoteAccess_RASPort"
            Case EnumWmi.PerfRawData_RemoteAccess_RASTotal
                sWmiClass = "Win32_PerfRawData_RemoteAccess_RASTotal"
            Case EnumWmi.PerfRawData_RSVP_ACSPerRSVPService
                sWmiClass = "Win32_PerfRawData_RSVP_ACSPerRSVPService"
            Case EnumWmi.PerfRawData_Spooler_PrintQueue
                sWmiClass = "Win32_PerfRawData_Spooler_PrintQueue"
            Case EnumWmi.PerfRawData_TapiSrv_Telephony
                sWmiClass = "Win32_PerfRawData_TapiSrv_Telephony"
            Case EnumWmi.PerfRawData_Tcpip_ICMP
                sWmiClass = "Win32_PerfRawData_Tcpip_ICMP"
            Case EnumWmi.PerfRawData_Tcpip_IP
                sWmiClass = "Win32_PerfRawData_Tcpip_IP"
            Case EnumWmi.PerfRawData_Tcpip_NBTConnection
                sWmiClass = "Win32_PerfRawData_Tcpip_NBTConnection"
            Case EnumWmi.PerfRawData_Tcpip_NetworkInterface
                sWmiClass = "Win32_PerfRawData_Tcpip_NetworkInterface"
            Case EnumWmi.PerfRawData_Tcpip_TCP
                sWmiClass = "Win32_PerfRawData_Tcpip_TCP"
            Case EnumWmi.PerfRawData_Tcpip_UDP
                sWmiClass = "Win32_PerfRawData_Tcpip_UDP"
            Case EnumWmi.PerfRawData_W3SVC_WebService
                sWmiClass = "Win32_PerfRawData_W3SVC_WebService"
            Case EnumWmi.PhysicalMemory
                sWmiClass = "Win32_PhysicalMemory"
            Case EnumWmi.PhysicalMemoryArray
                sWmiClass = "Win32_PhysicalMemoryArray"
            Case EnumWmi.PhysicalMemoryLocation
                sWmiClass = "Win32_PhysicalMemoryLocation"
            Case EnumWmi.PNPAllocatedResource
                sWmiClass = "Win32_PNPAllocatedResource"
            Case EnumWmi.PnPDevice
                sWmiClass = "Win32_PnPDevice"
            Case EnumWmi.PnPEntity
                sWmiClass = "Win32_PnPEntity"
            Case EnumWmi.PointingDevice
                sWmiClass = "Win32_PointingDevice"
            Case EnumWmi.PortableBattery
                sWmiClass = "Win32_PortableBattery"
            Case EnumWmi.PortConnector
                sWmiClass = "Win32_PortConnector"
            Case EnumWmi.PortResource
                sWmiClass = "Win32_PortResource"
            Case EnumWmi.POTSModem
                sWmiClass = "Win32_POTSModem"
            Case EnumWmi.POTSModemToSerialPort
                sWmiClass = "Win32_POTSModemToSerialPort"
            Case EnumWmi.PowerManagementEvent
                sWmiClass = "Win32_PowerManagementEvent"
            Case EnumWmi.Printer
                sWmiClass = "Win32_Printer"
            Case EnumWmi.PrinterConfiguration
                sWmiClass = "Win32_PrinterConfiguration"
            Case EnumWmi.PrinterController
                sWmiClass = "Win32_PrinterController"
            Case EnumWmi.PrinterDriverDll
                sWmiClass = "Win32_PrinterDriverDll"
            Case EnumWmi.PrinterSetting
                sWmiClass = "Win32_PrinterSetting"
            Case EnumWmi.PrinterShare
                sWmiClass = "Win32_PrinterShare"
            Case EnumWmi.PrintJob
                sWmiClass = "Win32_PrintJob"
            Case EnumWmi.PrivilegesStatus
                sWmiClass = "Win32_PrivilegesStatus"
            Case EnumWmi.Process
                sWmiClass = "Win32_Process"
            Case EnumWmi.Processor
                sWmiClass = "Win32_Processor"
            Case EnumWmi.ProcessStartup
                sWmiClass = "Win32_ProcessStartup"
            Case EnumWmi.Product
                sWmiClass = "Win32_Product"
            Case EnumWmi.ProductCheck
                sWmiClass = "Win32_ProductCheck"
            Case EnumWmi.ProductResource
                sWmiClass = "Win32_ProductResource"
            Case EnumWmi.ProductSoftwareFeatures
                sWmiClass = "Win32_ProductSoftwareFeatures"
            Case EnumWmi.ProgIDSpecification
                sWmiClass = "Win32_ProgIDSpecification"
            Case EnumWmi.ProgramGroup
                sWmiClass = "Win32_ProgramGroup"
            Case EnumWmi.ProgramGroupContents
                sWmiClass = "Win32_ProgramGroupContents"
            Case EnumWmi.ProgramGroupOrItem
                sWmiClass = "Win32_ProgramGroupOrItem"
            Case EnumWmi.Property
                sWmiClass = "Win32_Property"
            Case EnumWmi.ProtocolBinding
                sWmiClass = "Win32_ProtocolBinding"
            Case EnumWmi.PublishComponentAction
                sWmiClass = "Win32_PublishComponentAction"
            Case EnumWmi.QuickFixEngineering
                sWmiClass = "Win32_QuickFixEngineering"
            Case EnumWmi.Refrigeration
                sWmiClass = "Win32_Refrigeration"
            Case EnumWmi.Registry
                sWmiClass = "Win32_Registry"
            Case EnumWmi.RegistryAction
                sWmiClass = "Win32_RegistryAction"
            Case EnumWmi.RemoveFileAction
                sWmiClass = "Win32_RemoveFileAction"
            Case EnumWmi.RemoveIniAction
                sWmiClass = "Win32_RemoveIniAction"
            Case EnumWmi.ReserveCost
                sWmiClass = "Win32_ReserveCost"
            Case EnumWmi.ScheduledJob
                sWmiClass = "Win32_ScheduledJob"
            Case EnumWmi.SCSIController
                sWmiClass = "Win32_SCSIController"
            Case EnumWmi.SCSIControllerDevice
                sWmiClass = "Win32_SCSIControllerDevice"
            Case EnumWmi.SecurityDescriptor
                sWmiClass = "Win32_SecurityDescriptor"
            Case EnumWmi.SecuritySetting
                sWmiClass = "Win32_SecuritySetting"
            Case EnumWmi.SecuritySettingAccess
                sWmiClass = "Win32_SecuritySettingAccess"
            Case EnumWmi.SecuritySettingAuditing
                sWmiClass = "Win32_SecuritySettingAuditing"
            Case EnumWmi.SecuritySettingGroup
                sWmiClass = "Win32_SecuritySettingGroup"
            Case EnumWmi.SecuritySettingOfLogicalFile
                sWmiClass = "Win32_SecuritySettingOfLogicalFile"
            Case EnumWmi.SecuritySettingOfLogicalShare
                sWmiClass = "Win32_SecuritySettingOfLogicalShare"
            Case EnumWmi.SecuritySettingOfObject
                sWmiClass = "Win32_SecuritySettingOfObject"
            Case EnumWmi.SecuritySettingOwner
                sWmiClass = "Win32_SecuritySettingOwner"
            Case EnumWmi.SelfRegModuleAction
                sWmiClass = "Win32_SelfRegModuleAction"
            Case EnumWmi.SerialPort
                sWmiClass = "Win32_SerialPort"
            Case EnumWmi.SerialPortConfiguration
                sWmiClass = "Win32_SerialPortConfiguration"
            Case EnumWmi.SerialPortSetting
                sWmiClass = "Win32_SerialPortSetting"
            Case EnumWmi.Service
                sWmiClass = "Win32_Service"
            Case EnumWmi.ServiceControl
                sWmiClass = "Win32_ServiceControl"
            Case EnumWmi.ServiceSpecification
                sWmiClass = "Win32_ServiceSpecification"
            Case EnumWmi.ServiceSpecificationService
                sWmiClass = "Win32_ServiceSpecificationService"
            Case EnumWmi.SettingCheck
                sWmiClass = "Win32_SettingCheck"
            Case EnumWmi.Share
                sWmiClass = "Win32_Share"
            Case EnumWmi.ShareToDirectory
                sWmiClass = "Win32_ShareToDirectory"
            Case EnumWmi.ShortcutAction
                sWmiClass = "Win32_ShortcutAction"
            Case EnumWmi.ShortcutFile
                sWmiClass = "Win32_ShortcutFile"
            Case EnumWmi.ShortcutSAP
                sWmiClass = "Win32_ShortcutSAP"
            Case EnumWmi.SID
                sWmiClass = "Win32_SID"
            Case EnumWmi.SMBIOSMemory
                sWmiClass = "Win32_SMBIOSMemory"
            Case EnumWmi.SoftwareElement
                sWmiClass = "Win32_SoftwareElement"
            Case EnumWmi.SoftwareElementAction
                sWmiClass = "Win32_SoftwareElementAction"
            Case EnumWmi.SoftwareElementCheck
                sWmiClass = "Win32_SoftwareElementCheck"
            Case EnumWmi.SoftwareElementCondition
                sWmiClass = "Win32_SoftwareElementCondition"
            Case EnumWmi.SoftwareElementResource
                sWmiClass = "Win32_SoftwareElementResource"
            Case EnumWmi.SoftwareFeature
                sWmiClass = "Win32_SoftwareFeature"
            Case EnumWmi.SoftwareFeatureAction
                sWmiClass = "Win32_SoftwareFeatureAction"
            Case EnumWmi.SoftwareFeatureCheck
                sWmiClass = "Win32_SoftwareFeatureCheck"
            Case EnumWmi.SoftwareFeatureParent
                sWmiClass = "Win32_SoftwareFeatureParent"
            Case EnumWmi.SoftwareFeatureSoftwareElements
                sWmiClass = "Win32_SoftwareFeatureSoftwareElements"
            Case EnumWmi.SoundDevice
                sWmiClass = "Win32_SoundDevice"
            Case EnumWmi.StartupCommand
                sWmiClass = "Win32_StartupCommand"
            Case EnumWmi.SubDirectory
                sWmiClass = "Win32_SubDirectory"
            Case EnumWmi.SystemAccount
                sWmiClass = "Win32_SystemAccount"
            Case EnumWmi.SystemBIOS
                sWmiClass = "Win32_SystemBIOS"
            Case EnumWmi.SystemBootConfiguration
                sWmiClass = "Win32_SystemBootConfiguration"
            Case EnumWmi.SystemDesktop
                sWmiClass = "Win32_SystemDesktop"
            Case EnumWmi.SystemDevices
                sWmiClass = "Win32_SystemDevices"
            Case EnumWmi.SystemDriver
                sWmiClass = "Win32_SystemDriver"
            Case EnumWmi.SystemDriverPNPEntity
                sWmiClass = "Win32_SystemDriverPNPEntity"
            Case EnumWmi.SystemEnclosure
                sWmiClass = "Win32_SystemEnclosure"
            Case EnumWmi.SystemLoadOrderGroups
                sWmiClass = "Win32_SystemLoadOrderGroups"
            Case EnumWmi.SystemLogicalMemoryConfiguration
                sWmiClass = "Win32_SystemLogicalMemoryConfiguration"
            Case EnumWmi.SystemMemoryResource
                sWmiClass = "Win32_SystemMemoryResource"
            Case EnumWmi.SystemNetworkConnections
                sWmiClass = "Win32_SystemNetworkConnections"
            Case EnumWmi.SystemOperatingSystem
                sWmiClass = "Win32_SystemOperatingSystem"
            Case EnumWmi.SystemPartitions
                sWmiClass = "Win32_SystemPartitions"
            Case EnumWmi.SystemProcesses
                sWmiClass = "Win32_SystemProcesses"
            Case EnumWmi.SystemProgramGroups
                sWmiClass = "Win32_SystemProgramGroups"
            Case EnumWmi.SystemResources
                sWmiClass = "Win32_SystemResources"
            Case EnumWmi.SystemServices
                sWmiClass = "Win32_SystemServices"
            Case EnumWmi.SystemSetting
                sWmiClass = "Win32_SystemSetting"
            Case EnumWmi.SystemSlot
                sWmiClass = "Win32_SystemSlot"
            Case EnumWmi.SystemSystemDriver
                sWmiClass = "Win32_SystemSystemDriver"
            Case EnumWmi.SystemTimeZone
                sWmiClass = "Win32_SystemTimeZone"
            Case EnumWmi.SystemUsers
                sWmiClass = "Win32_SystemUsers"
            Case EnumWmi.TapeDrive
                sWmiClass = "Win32_TapeDrive"
            Case EnumWmi.TemperatureProbe
                sWmiClass = "Win32_TemperatureProbe"
            Case EnumWmi.Thread
                sWmiClass = "Win32_Thread"
            Case EnumWmi.TimeZone
                sWmiClass = "Win32_TimeZone"
            Case EnumWmi.Trustee
                sWmiClass = "Win32_Trustee"
            Case EnumWmi.TypeLibraryAction
                sWmiClass = "Win32_TypeLibraryAction"
            Case EnumWmi.UninterruptiblePowerSupply
                sWmiClass = "Win32_UninterruptiblePowerSupply"
            Case EnumWmi.USBController
                sWmiClass = "Win32_USBController"
            Case EnumWmi.USBControllerDevice
                sWmiClass = "Win32_USBControllerDevice"
            Case EnumWmi.UserAccount
                sWmiClass = "Win32_UserAccount"
            Case EnumWmi.UserDesktop
                sWmiClass = "Win32_UserDesktop"
            Case EnumWmi.VideoConfiguration
                sWmiClass = "Win32_VideoConfiguration"
            Case EnumWmi.VideoController
                sWmiClass = "Win32_VideoController"
            Case EnumWmi.VideoSettings
                sWmiClass = "Win32_VideoSettings"
            Case EnumWmi.VoltageProbe
                sWmiClass = "Win32_VoltageProbe"
            Case EnumWmi.WMIElementSetting
                sWmiClass = "Win32_WMIElementSetting"
            Case EnumWmi.WMISetting
                sWmiClass = "Win32_WMISetting"
            Case Else
                sWmiClass = String.Empty
        End Select

        Return sWmiClass
    End Function


    ''' <summary>
    ''' Runs a WQL query against the class mapped from Type and returns the matching
    ''' ManagementObject instances in result order. An empty array can mean there is no class
    ''' mapping, no match, or a failure inside the Try; the three cases cannot be told apart.
    ''' </summary>
    Public Function _Wmi_GetObject(ByVal Type As EnumWmi, Optional ByVal Field As String = "*", Optional ByVal Where As String = "") As ManagementObject()
        Dim sWmiQuery As String = String.Empty
        Dim sWmiClass As String = _Wmi_GetStr(Type)
        Dim oObject As ManagementObjectSearcher = Nothing
        Dim oWmi As ManagementObject = Nothing
        Dim oWmiData As ManagementObjectCollection = Nothing
        Dim aReturn() As ManagementObject = New ManagementObject() {}

        If Not String.IsNullOrEmpty(sWmiClass) Then
            ' An empty Field falls back to all properties. Field and Where are placed into the
            ' query text as given, without quoting or checking.
            If String.IsNullOrEmpty(Field) Then
                Field = "*"
            End If
            ' Example: Processor with Field Name and Where DeviceID='CPU0' builds SELECT Name FROM
            ' Win32_Processor WHERE DeviceID='CPU0'.
            sWmiQuery = "SELECT " + Field + " FROM " + sWmiClass
            If Not String.IsNullOrEmpty(Where) Then
                sWmiQuery = sWmiQuery + " WHERE " + Where
            End If
            Try
                ' The searcher is created with only a query string, so it runs in the default
                ' management scope on the local machine.
                oObject = New ManagementObjectSearcher(sWmiQuery)
                oWmiData = oObject.Get()
                If Not oWmiData Is Nothing Then
                    For Each oWmi In oWmiData
                        ' The array grows by one slot for each object. Objects gathered before an
                        ' exception stay in the array and are returned as a partial result.
                        ReDim Preserve aReturn(aReturn.Length)
                        aReturn(aReturn.Length - 1) = oWmi
                        oWmi = Nothing
                    Next
                End If
            Catch ex As Exception

            End Try
        End If

        ' The result is assigned before the cleanup below. Erase and Nothing act only on the local
        ' variable, while the function's return value keeps its own reference to the array.
        _Wmi_GetObject = aReturn

        'Cleaning
        sWmiQuery = Nothing
        sWmiClass = Nothing
        Erase aReturn
        aReturn = Nothing

        ' The collection and the searcher are disposed last, after the objects have been placed in
        ' the returned array.
        If Not oWmiData Is Nothing Then
            oWmiData.Dispose()
            oWmiData = Nothing
        End If
        If Not oObject Is Nothing Then
            oObject.Dispose()
            oObject = Nothing
        End If
    End Function

    ''' <summary>
    ''' Runs the same query as _Wmi_GetObject but flattens the result into Name/Value text pairs:
    ''' all properties of the first object, then all of the next, with no marker between objects.
    ''' With several matches the same names repeat, so callers must group entries by position. A
    ''' failure yields an empty array or the pairs gathered so far.
    ''' </summary>
    Public Function _Wmi_Get(ByVal Type As EnumWmi, Optional ByVal Field As String = "*", Optional ByVal Where As String = "") As S_WmiInfo()
        Dim sWmiQuery As String = String.Empty
        Dim sValue As String
        Dim sWmiClass As String = _Wmi_GetStr(Type)
        Dim oObject As ManagementObjectSearcher = Nothing
        Dim oWmiData As ManagementObjectCollection = Nothing
        Dim oProp As PropertyData = Nothing
        Dim i As Integer
        Dim aReturn() As S_WmiInfo = New S_WmiInfo() {}

        If Not String.IsNullOrEmpty(sWmiClass) Then
            If String.IsNullOrEmpty(Field) Then
                Field = "*"
            End If
            sWmiQuery = "SELECT " + Field + " FROM " + sWmiClass
            If Not String.IsNullOrEmpty(Where) Then
                sWmiQuery = sWmiQuery + " WHERE " + Where
            End If
            Try
                oObject = New ManagementObjectSearcher(sWmiQuery)
                oWmiData = oObject.Get()
                If Not oWmiData Is Nothing Then
                    For Each oWmi As ManagementObject In oWmiData
                        For Each oProp In oWmi.Properties
                            ' A property with no value still produces an entry, with an empty
                            ' Value, so each object contributes exactly one entry per selected
                            ' property.
                            If oProp.Value Is Nothing Then
                                ReDim Preserve aReturn(aReturn.Length)
                                With aReturn(aReturn.Length - 1)
                                    .Name = oProp.Name
                                    .Value = String.Empty
                                End With
                            Else
                                ' sValue starts empty, so if ToString throws, the entry is still
                                ' added, with an empty Value.
                                sValue = String.Empty
                                Try
                                    sValue = oProp.Value.ToString
                                Catch ex As Exception

                                End Try
                                If sValue.TrimStart.ToUpper.StartsWith("SYSTEM.STRING") Then
                                    Try
                                        ' Length and indexing are late bound on the Object value
                                        ' here. If either fails, the catch stores the raw value
                                        ' through an implicit conversion to String instead.
                                        If oProp.Value.Length > 0 Then
                                            sValue = String.Empty
                                            For i = 0 To oProp.Value.Length - 1
                                                If i > 0 Then
                                                    sValue = sValue + ";"
                                                End If
                                                sValue = sValue & oProp.Value(i)
                                            Next
                                        Else
                                            sValue = String.Empty
                                        End If
                                    Catch ex As Exception
                                        sValue = oProp.Value
                                    End Try
                                End If
                                ReDim Preserve aReturn(aReturn.Length)
                                With aReturn(aReturn.Length - 1)
                                    .Name = oProp.Name
                                    .Value = sValue
                                End With
                            End If
                            oProp = Nothing
                        Next
                    Next
                End If
            Catch ex As Exception

            End Try
        End If

        ' As in _Wmi_GetObject, the return value holds its own reference, so erasing the local
        ' afterwards does not empty the result.
        _Wmi_Get = aReturn

        'Cleaning
        sWmiQuery = Nothing
        sValue = Nothing
        sWmiClass = Nothing
        Erase aReturn
        aReturn = Nothing

        If Not oWmiData Is Nothing Then
            oWmiData.Dispose()
            oWmiData = Nothing
        End If
        If Not oObject Is Nothing Then
            oObject.Dispose()
            oObject = Nothing
        End If
    End Function

#End Region

#Region "IP"

    Public Sub _Ip_GetIPv4(ByVal oIP As IPEndPoint, ByRef Address As String)
        Dim bDoManual As Boolean = True
        Dim iIndex As Integer
        Dim oType As AddressFamily

        'Try to get IP
        Try
            ' Reading AddressFamily on a Nothing endpoint throws here. The empty catch then leaves
            ' bDoManual True, so the DNS fallback runs.
            oType = oIP.AddressFamily
            Select Case oType
                Case AddressFamily.InterNetwork
                    Address = oIP.Address.ToString
                    bDoManual = False
            End Select
        Catch ex As Exception

        End Try

        Try
            If bDoManual OrElse String.Compare(Address, "0.0.0.0") = 0 Then
                With Dns.GetHostEntry(Environment.MachineName)
                    ' FindIndex picks the first IPv4 entry in DNS order and skips any IPv6
                    ' entries, even when they come first.
                    iIndex = Array.FindIndex(.AddressList, Function(a As IPAddress) a.AddressFamily = AddressFamily.InterNetwork)
                    If iIndex >= 0 Then
                        Address = .AddressList(iIndex).ToString
                    End If
                End With
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds an IPv4 endpoint. A dotted IPv4 literal is used as it is, while a host name, an
    ''' unparseable string or an IPv6 literal goes through DNS, and the first IPv4 address found is
    ''' used. Returns Nothing when DNS lists no IPv4 address. DNS failures are not caught and reach
    ''' the caller. CInt(Port) throws for a value outside the Integer range, and IPEndPoint throws
    ''' for a port outside 0 to 65535.
    ''' </summary>
    Public Function _Ip_GetAddressNetwork(ByVal Address As String, ByVal Port As Long) As EndPoint
        Dim oReturn As EndPoint = Nothing
        Dim iIndex As Integer
        Dim oIP As IPAddress = Nothing
        Dim oFamily As AddressFamily = AddressFamily.Unknown

        If IPAddress.TryParse(Address, oIP) Then
            ' oFamily stays Unknown when parsing fails, which sends the text to the DNS branch.
            oFamily = oIP.AddressFamily
        End If

        If oFamily = AddressFamily.InterNetwork Then
            oReturn = New IPEndPoint(oIP, CInt(Port))
        Else
            With Dns.GetHostEntry(Address)
                iIndex = Array.FindIndex(.AddressList, Function(a As IPAddress) a.AddressFamily = AddressFamily.InterNetwork)
                If iIndex >= 0 Then
                    oReturn = New IPEndPoint(.AddressList(iIndex), CInt(Port))
                End If
            End With
        End If

        _Ip_GetAddressNetwork = oReturn

        'Cleaning
        oReturn = Nothing
        oIP = Nothing
    End Function

    Public Function _Ip_AddressIsSame(ByVal ReferenceAddress As String, ByVal AddressToCheck As String) As Boolean
        Dim aReferenceAddress() As String = New String() {}
        Dim aAddressToCheck() As String = New String() {}
        Dim bReturn As Boolean
        Dim iIndex As Integer
        Dim iLastIndex As Integer
        Dim iLastIndexToCheck As Integer

        ' A Nothing argument throws a NullReferenceException at Split; this method has no Try.
        aReferenceAddress = ReferenceAddress.Split(CChar("."))
        If aReferenceAddress.Length < 4 Then
            iLastIndex = aReferenceAddress.Length
            ' ReDim Preserve keeps the parts already split. The new slots receive 0, stored as the
            ' string 0 through implicit conversion, so they compare equal to a literal 0 part in
            ' the other address.
            ReDim Preserve aReferenceAddress(3)
            For iIndex = iLastIndex To aReferenceAddress.Length - 1
                aReferenceAddress(iIndex) = 0
            Next
        End If

        aAddressToCheck = AddressToCheck.Split("."c)
        If aAddressToCheck.Length < 4 Then
            iLastIndexToCheck = aAddressToCheck.Length
            ReDim Preserve aAddressToCheck(3)
            For iIndex = iLastIndexToCheck To aAddressToCheck.Length - 1
                aAddressToCheck(iIndex) = 0
            Next
        End If

        bReturn = True
        ' Val reads the leading number of each reference part, so only a part that reads as 255 is
        ' a wildcard. Every other part must match the other address's part as identical text, so
        ' 01 and 1 differ.
        For iIndex = 0 To aReferenceAddress.Length - 1
            If Not Val(aReferenceAddress(iIndex)) = 255 Then
                If Not aAddressToCheck(iIndex) = aReferenceAddress(iIndex) Then
                    bReturn = False
                    Exit For
                End If
            End If
        Next

        _Ip_AddressIsSame = bReturn

        'Cleaning
        aReferenceAddress = Nothing
        aAddressToCheck = Nothing
    End Function

    Public Function _Ip_StringPrepare(ByVal Value As String) As String
        Dim oStringBuilder As New StringBuilder

        oStringBuilder.Append(Value)
        oStringBuilder.Replace("/", "##!42!##")
        oStringBuilder.Replace(":", "##!58!##")

        _Ip_StringPrepare = oStringBuilder.ToString

        'Cleaning
        oStringBuilder.Clear()
    End Function

    ''' <summary>
    ''' Inverse of _Ip_StringPrepare: each marker is turned back into its character. For both
    ''' methods a Nothing Value gives an empty string, because StringBuilder.Append ignores a
    ''' Nothing string.
    ''' </summary>
    Public Function _Ip_StringUnPrepare(ByVal Value As String) As String
        Dim oStringBuilder As New StringBuilder

        oStringBuilder.Append(Value)
        oStringBuilder.Replace("##!42!##", "/")
        oStringBuilder.Replace("##!58!##", ":")

        _Ip_StringUnPrepare = oStringBuilder.ToString

        'Cleaning
        oStringBuilder.Clear()
    End Function

    Public Function _Ip_AddressFromBroadcast(ByVal BroadcastAddress As String, ByVal LocalAddress As String) As String
        Dim oReturn As String
        Dim aBroadcast() As String = New String() {}
        Dim aLocal() As String = New String() {}
        Dim aLocalIP() As IPAddress = New IPAddress() {}
        Dim iIndex As Integer
        Dim iIndexAdress As Integer
        Dim bUseCustom As Boolean

        Try
            ' With no local address given, the first IPv4 address of this host is used. If the
            ' lookup returns Nothing, FindIndex throws and the catch returns the limited broadcast
            ' address.
            If String.IsNullOrEmpty(LocalAddress) Then
                aLocalIP = _Ip_LocalAddress()
                iIndex = Array.FindIndex(aLocalIP, Function(a As IPAddress) a.AddressFamily = AddressFamily.InterNetwork)
                If iIndex >= 0 Then
                    LocalAddress = aLocalIP(iIndex).ToString
                End If
            End If

            ' An empty pattern leaves zero parts, so the check loop below does nothing and the
            ' padding turns the pattern into four 255 parts.
            If String.IsNullOrEmpty(BroadcastAddress) Then
                iIndexAdress = 0
            Else
                aBroadcast = BroadcastAddress.Split(CChar("."))
                iIndexAdress = aBroadcast.Length
            End If

            bUseCustom = True
            For iIndex = 0 To iIndexAdress - 1
                ' IsNumeric accepts any text that converts to a number. Only a part that is
                ' neither numeric nor * makes the method return the pattern unchanged.
                If Not (IsNumeric(aBroadcast(iIndex)) OrElse String.Compare(aBroadcast(iIndex), "*", True) = 0) Then
                    bUseCustom = False
                    Exit For
                End If
            Next

            If iIndexAdress < 4 Then
                If bUseCustom Then
                    ' ReDim Preserve widens the split array to four slots, and each assigned 255
                    ' is stored as the string 255.
                    ReDim Preserve aBroadcast(3)
                    For iIndex = iIndexAdress To aBroadcast.Length - 1
                        aBroadcast(iIndex) = 255
                    Next
                End If
            End If

            If bUseCustom Then
                aLocal = LocalAddress.Split("."c)
                For iIndex = 0 To aBroadcast.Length - 1
                    ' ToLower leaves * unchanged. Only * parts are replaced, each by the local
                    ' address's part at the same index.
                    Select Case aBroadcast(iIndex).ToLower
                        Case "*"
                            aBroadcast(iIndex) = aLocal(iIndex)
                    End Select
                Next
                oReturn = String.Join(".", aBroadcast)
            Else
                oReturn = BroadcastAddress
            End If
        Catch ex As Exception
            ' IPAddress.Broadcast is the limited broadcast address, whose text is 255.255.255.255.
            oReturn = IPAddress.Broadcast.ToString
        End Try

        _Ip_AddressFromBroadcast = oReturn

        'Cleaning
        aBroadcast = Nothing
        aLocal = Nothing
        aLocalIP = Nothing
        oReturn = Nothing
    End Function

    ''' <summary>
    ''' Returns every address DNS lists for this host name, IPv4 and IPv6 together in DNS order, or
    ''' Nothing if the lookup throws. Callers must handle Nothing as well as an array with no IPv4
    ''' entries.
    ''' </summary>
    Public Function _Ip_LocalAddress() As IPAddress()
        Try
            Return Dns.GetHostEntry(Dns.GetHostName()).AddressList
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "Controls"

    'To use inside Form_Load
    Public Sub _Control_ModifyTabIndexValue(ByRef oControlParent As Control, ByVal oControl As Control)
        ' Makes room in the tab order for oControl among the children of oControlParent. Each
        ' other child whose TabIndex is at or above oControl's is moved up by one, and oControl
        ' keeps its own value. Example: oControl at 2 with siblings at 0, 1, 2 and 3 leaves the
        ' siblings at 0, 1, 3 and 4, so oControl is the only control at 2. Calling it again for
        ' the same control shifts the siblings once more.
        Dim iIndex As Integer
        Dim hWnd As IntPtr
        Dim iTabIndexOriginal As Integer
        Dim oSelf As Control
        Dim bIsGoodControl As Boolean
        Dim iTabIndexControlWork As Integer

        If Not oControlParent Is Nothing Then
            oSelf = oControlParent
            Try
                ' Reading Handle creates the window handle if it does not exist yet, and the
                ' handle is what identifies oControl among the children below. If these reads
                ' fail, hWnd stays zero and the original index 0, so every child whose handle can
                ' be read is shifted.
                hWnd = oControl.Handle
                iTabIndexOriginal = oControl.TabIndex
            Catch ex As Exception

            End Try
            Try
                For iIndex = 0 To oSelf.Controls.Count - 1
                    bIsGoodControl = False
                    With oSelf.Controls.Item(iIndex)
                        Try
                            ' Comparing handles rather than references is what skips oControl
                            ' itself. Reading each child's Handle also creates that child's
                            ' handle.
                            If hWnd <> .Handle Then
                                Try
                                    iTabIndexControlWork = .TabIndex
                                    bIsGoodControl = True
                                Catch ex As Exception

                                End Try
                            End If
                        Catch ex As Exception

                        End Try
                        If bIsGoodControl Then
                            ' Children below oControl's original index keep their place. Shifted
                            ' children all move by exactly one, so their order among themselves
                            ' does not change.
                            If iTabIndexControlWork >= iTabIndexOriginal Then
                                Try
                                    .TabIndex += 1
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    End With
                Next
            Catch ex As Exception

            End Try

            'Cleaning
            oSelf = Nothing
        End If
    End Sub

#End Region

#Region "MacAddress"

    ''' <summary>
    ''' Returns the physical address of the first network interface that is up and of type Ethernet,
    ''' as hex digits without separators, or an empty string. That first interface decides the
    ''' result: the loop ends there even when its address is empty. Wireless and other interface
    ''' types are not considered.
    ''' </summary>
    Public Function _MACAddress_Get() As String
        Dim sMac As String = String.Empty
        Dim iCount As Integer

        _MACAddress_Get = String.Empty

        For iCount = 0 To NetworkInterface.GetAllNetworkInterfaces().Count - 1
            Try
                ' An exception while inspecting one interface only skips that interface; the loop
                ' goes on with the next index.
                Select Case NetworkInterface.GetAllNetworkInterfaces()(iCount).OperationalStatus
                    Case OperationalStatus.Up
                        If String.Compare(NetworkInterface.GetAllNetworkInterfaces()(iCount).NetworkInterfaceType.ToString, "Ethernet", True) = 0 Then
                            sMac = NetworkInterface.GetAllNetworkInterfaces()(iCount).GetPhysicalAddress.ToString
                            If Not String.IsNullOrEmpty(sMac) Then
                                _MACAddress_Get = sMac
                                iCount = NetworkInterface.GetAllNetworkInterfaces.Count
                            End If
                            sMac = Nothing
                            Exit For
                        End If
                End Select
            Catch ex As Exception

            End Try
        Next

        'Cleaning
        sMac = Nothing
    End Function

#End Region

#Region "Guid"

    ''' <summary>
    ''' Returns a new GUID in the N format, which is 32 hex digits with no hyphens or braces,
    ''' upper-cased.
    ''' </summary>
    Public Function _Guid_Get() As String
        Dim oGuid As Guid

        Try
            oGuid = Guid.NewGuid()
            Return oGuid.ToString("N").ToUpper
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

#End Region

#Region "Process"

    ''' <summary>
    ''' True only when at least two processes share the name. A program checking its own name
    ''' therefore learns that another copy runs besides itself, while a count of 1 or 0 gives False.
    ''' </summary>
    Public Function _Process_AlreadyInMemory(ByVal ProcessName As String) As Boolean
        Dim bReturn As Boolean = False

        If _Process_CountInMemory(ProcessName) > 1 Then
            bReturn = True
        End If

        _Process_AlreadyInMemory = bReturn
    End Function

    ''' <summary>
    ''' Counts the processes whose name matches ProcessName, given without the .exe extension as
    ''' GetProcessesByName expects. Empty input or a failure gives 0.
    ''' </summary>
    Public Function _Process_CountInMemory(ByVal ProcessName As String) As Integer
        Dim aProcessList() As Process
        Dim iReturn As Integer = 0

        If Not String.IsNullOrEmpty(ProcessName) Then
            Try
                aProcessList = Process.GetProcessesByName(ProcessName)
                If Not aProcessList Is Nothing Then
                    iReturn = aProcessList.Length
                    aProcessList = Nothing
                End If
                aProcessList = Nothing
            Catch ex As Exception

            End Try
        End If

        Return iReturn
    End Function

    ''' <summary>
    ''' Returns the first process found under ProcessName, or under the application's product name
    ''' when ProcessName is empty. Returns Nothing when no such process is running. When several
    ''' share the name, which one comes first depends on GetProcessesByName, not on any rule here.
    ''' </summary>
    Public Function _Process_GetInformation(ByVal ProcessName As String) As Process
        Dim oReturn As Process = Nothing
        Dim aProcess() As Process = New Process() {}

        If String.IsNullOrEmpty(ProcessName) Then
            ProcessName = Application.ProductName
        End If

        Try
            aProcess = Process.GetProcessesByName(ProcessName)
            If Not aProcess Is Nothing Then
                If aProcess.Length > 0 Then
                    oReturn = aProcess(0)
                End If
            End If
        Catch ex As Exception

        End Try

        If Not aProcess Is Nothing Then
            Erase aProcess
            aProcess = Nothing
        End If

        Return oReturn
    End Function

    ''' <summary>
    ''' List form of the lookup. vList is replaced by a new empty array before searching, so after a
    ''' False return the caller holds an empty array, not the old contents. On success vList gets a
    ''' shallow copy of the found array that shares the same Process objects, and the method returns
    ''' True.
    ''' </summary>
    Public Function _Process_GetInformation(ByVal ProcessName As String, ByRef vList() As Process) As Boolean
        Dim aProcess() As Process = New Process() {}
        Dim bReturn As Boolean = False

        Erase vList
        vList = Nothing
        vList = New Process() {}

        If String.IsNullOrEmpty(ProcessName) Then
            ProcessName = Application.ProductName
        End If

        Try
            aProcess = Process.GetProcessesByName(ProcessName)
            If Not aProcess Is Nothing Then
                If aProcess.Length > 0 Then
                    vList = CType(aProcess.Clone, Process())
                    bReturn = True
                End If
            End If
        Catch ex As Exception

        End Try

        If Not aProcess Is Nothing Then
            Erase aProcess
            aProcess = Nothing
        End If

        Return bReturn
    End Function

#End Region

#Region "SendMessage"

    Private Function SendMessageTimeout(ByVal Handle As UIntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByVal Flags As SendMessageTimeoutFlags, ByVal Milliseconds As Integer, ByRef Result As IntPtr) As IntPtr
    End Function

    Private Function SendMessageTimeout(ByVal Handle As UIntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As StringBuilder, ByVal Flags As SendMessageTimeoutFlags, ByVal Milliseconds As Integer, ByRef Result As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Reads a window's text with two messages: WM_GETTEXTLENGTH for the length, then WM_GETTEXT
    ''' into a StringBuilder one larger for the terminating null. Example: a window showing Save
    ''' reports length 4, so the buffer capacity is 5. With TimeOut above 0 both messages go through
    ''' SendMessageTimeout, which gives up after that many milliseconds, while 0 uses SendMessage,
    ''' which waits without limit. A zero length, a failed or timed-out length query, or an
    ''' exception gives an empty string.
    ''' </summary>
    Public Function _SendMessage_TextGet(ByVal Handle As IntPtr, Optional ByVal TimeOut As Integer = 0) As String
        Dim iResult As Integer
        Dim oReturn As New StringBuilder

        Try
            If TimeOut > 0 Then
                'WM_GETTEXTLENGTH
                If Not CInt(SendMessageTimeout(Handle, 14, 0, 0, SendMessageTimeoutFlags.SMTO_NORMAL, TimeOut, iResult)) > 0 Then
                    iResult = 0
                End If
            Else
                ' On the direct path the length is SendMessage's return value; the timeout path
                ' receives it through the ByRef result argument instead.
                iResult = SendMessage(Handle, 14, 0, 0)
            End If
            If iResult > 0 Then
                ' The capacity is passed as wParam, so the window writes at most that many
                ' characters, including the terminator.
                oReturn = New StringBuilder(iResult + 1)
                If TimeOut > 0 Then
                    'WM_GETTEXT
                    iResult = CInt(SendMessageTimeout(Handle, 13, oReturn.Capacity, oReturn, SendMessageTimeoutFlags.SMTO_NORMAL, TimeOut, iResult))
                Else
                    SendMessage(Handle, 13, oReturn.Capacity, oReturn)
                End If
            End If
        Catch ex As Exception

        End Try

        ' On the timeout path the WM_GETTEXT outcome stored in iResult is not checked; whatever
        ' the builder holds is returned, which is empty if nothing was copied.
        _SendMessage_TextGet = oReturn.ToString

        'Cleaning
        oReturn.Clear()
        oReturn = Nothing
    End Function

    ''' <summary>
    ''' Same steps as the IntPtr overload, for a handle held as UIntPtr, calling the UIntPtr
    ''' overloads of SendMessage and SendMessageTimeout.
    ''' </summary>
    Public Function _SendMessage_TextGet(ByVal Handle As UIntPtr, Optional ByVal TimeOut As Integer = 0) As String
        Dim iResult As Integer
        Dim oReturn As New StringBuilder

        Try
            If TimeOut > 0 Then
                'WM_GETTEXTLENGTH
                If Not CInt(SendMessageTimeout(Handle, 14, 0, 0, SendMessageTimeoutFlags.SMTO_NORMAL, TimeOut, iResult)) > 0 Then
                    iResult = 0
                End If
            Else
                iResult = SendMessage(Handle, 14, 0, 0)
            End If
            If iResult > 0 Then
                oReturn = New StringBuilder(iResult + 1)
                If TimeOut > 0 Then
                    'WM_GETTEXT
                    iResult = CInt(SendMessageTimeout(Handle, 13, oReturn.Capacity, oReturn, SendMessageTimeoutFlags.SMTO_NORMAL, TimeOut, iResult))
                Else
                    SendMessage(Handle, 13, oReturn.Capacity, oReturn)
                End If
            End If
        Catch ex As Exception

        End Try

        _SendMessage_TextGet = oReturn.ToString

        'Cleaning
        oReturn.Clear()
        oReturn = Nothing
    End Function

    ''' <summary>
    ''' Sets a window's text with WM_SETTEXT and returns True when the call's result is non-zero. On
    ''' the timeout path that result is SendMessageTimeout's own return, which reports that the
    ''' message was handled in time; on the direct path it is the window's reply to WM_SETTEXT. The
    ''' timeout path wraps the text in a StringBuilder because that is the only text-carrying
    ''' SendMessageTimeout overload declared for IntPtr handles.
    ''' </summary>
    Public Function _SendMessage_TextSet(ByVal Handle As IntPtr, ByVal Value As String, Optional ByVal TimeOut As Integer = 0) As Boolean
        Dim lReturn As Long = 0
        Dim lResult As Long
        Dim oText As New StringBuilder

        Try
            If TimeOut > 0 Then
                oText.Append(Value)
                'WM_SETTEXT
                lReturn = CLng(SendMessageTimeout(Handle, 12, 0, oText, SendMessageTimeoutFlags.SMTO_NORMAL, TimeOut, lResult))
            Else
                ' SendMessage blocks until the window has processed the message, so a hung target
                ' blocks the caller here; a positive TimeOut avoids waiting without limit.
                lReturn = SendMessage(Handle, 12, 0, Value)
            End If
        Catch ex As Exception
            lReturn = 0
        End Try

        _SendMessage_TextSet = Not (lReturn = 0)
    End Function

    ''' <summary>
    ''' Same steps as the IntPtr overload, for a handle held as UIntPtr, calling the UIntPtr
    ''' overloads.
    ''' </summary>
    Public Function _SendMessage_TextSet(ByVal Handle As UIntPtr, ByVal Value As String, Optional ByVal TimeOut As Integer = 0) As Boolean
        Dim lReturn As Long = 0
        Dim lResult As Long
        Dim oText As New StringBuilder

        Try
            If TimeOut > 0 Then
                oText.Append(Value)
                'WM_SETTEXT
                lReturn = CLng(SendMessageTimeout(Handle, 12, 0, oText, SendMessageTimeoutFlags.SMTO_NORMAL, TimeOut, lResult))
            Else
                lReturn = SendMessage(Handle, 12, 0, Value)
            End If
        Catch ex As Exception
            lReturn = 0
        End Try

        _SendMessage_TextSet = Not (lReturn = 0)
    End Function

#End Region

#Region "ListBox"

    ''' <summary>
    ''' Reads all items of another window's list box by index: LB_GETCOUNT for the count, then for
    ''' each item LB_GETTEXTLEN and LB_GETTEXT into a buffer one larger than the length. A count of
    ''' LB_ERR or 0 gives an empty array. An exception partway through returns the items read so
    ''' far, since the list is converted to an array after the Try. All messages go through plain
    ''' SendMessage, so a hung window blocks the call.
    ''' </summary>
    Public Function _SendMessage_ListBoxGet(ByVal Handle As IntPtr) As String()
        Dim lIndex As Integer
        Dim lCount As Long
        Dim iLength As Long
        Dim oText As StringBuilder = Nothing
        Dim oList As New List(Of String)

        Try
            'LB_GETCOUNT
            lCount = SendMessage(Handle, 395, 0, 0)
            'LB_ERR = -1
            If Not lCount = -1 AndAlso Not lCount = 0 Then
                ' Example: a count of 3 reads indices 0, 1 and 2, each into its own buffer sized
                ' to that item's reported length.
                For lIndex = 0 To lCount - 1
                    'LB_GETTEXTLEN
                    iLength = SendMessage(Handle, 394, lIndex, 0)
                    oText = New StringBuilder(CInt(iLength) + 1)
                    'LB_GETTEXT
                    SendMessage(Handle, 393, lIndex, oText)
                    oList.Add(oText.ToString)
                    oText.Clear()
                    oText = Nothing
                Next

            End If
        Catch ex As Exception

        End Try

        _SendMessage_ListBoxGet = oList.ToArray

        'Cleaning
        oList.Clear()
        oList = Nothing
    End Function

#End Region

#Region "PostMessage"

    ''' <summary>
    ''' Posts WM_SETTEXT and returns whether the message was queued. PostMessage does not wait for
    ''' the window, so True says nothing about whether the text was applied.
    ''' </summary>
    Public Function _PostMessage_TextSet(ByVal Handle As IntPtr, ByVal Value As String) As Boolean
        Dim bReturn As Boolean
        Dim oText As New StringBuilder

        Try
            oText.Append(Value)
            'WM_SETTEXT
            bReturn = PostMessage(Handle, 12, 0, oText)
        Catch ex As Exception
            bReturn = False
        End Try

        _PostMessage_TextSet = bReturn

        'Cleaning
        oText.Clear()
        oText = Nothing
    End Function

#End Region

#Region "Enum"

    ''' <summary>
    ''' Returns the smallest member value of the enum, converted to Long. It starts from the first
    ''' value GetValues returns and keeps any smaller value it meets. Example: members A = 3, B = -2
    ''' and C = 7 give -2. An enum with no members, or a type that is not an enum (GetValues throws,
    ''' and the catch handles it), gives 0, which cannot be told apart from a real minimum of 0.
    ''' </summary>
    Public Function _Enum_GetMin(ByVal EnumType As Type) As Long
        Dim lReturn As Long = 0
        Dim oValue As Object = Nothing
        Dim bFirst As Boolean = True

        Try
            For Each oValue In [Enum].GetValues(EnumType)
                If bFirst Then
                    bFirst = False
                    lReturn = CLng(oValue)
                Else
                    If CLng(oValue) < lReturn Then
                        lReturn = CLng(oValue)
                    End If
                End If
            Next
        Catch ex As Exception

        End Try

        _Enum_GetMin = lReturn

        'Cleaning
        oValue = Nothing

    End Function

    ''' <summary>
    ''' Mirror of _Enum_GetMin that keeps the largest value: A = 3, B = -2 and C = 7 give 7. For an
    ''' enum whose base type is an unsigned 64-bit integer, a value above Long.MaxValue makes CLng
    ''' throw, and the largest value reached before that is returned.
    ''' </summary>
    Public Function _Enum_GetMax(ByVal EnumType As Type) As Long
        Dim lReturn As Long = 0
        Dim oValue As Object = Nothing
        Dim bFirst As Boolean = True

        Try
            For Each oValue In [Enum].GetValues(EnumType)
                If bFirst Then
                    bFirst = False
                    lReturn = CLng(oValue)
                Else
                    If CLng(oValue) > lReturn Then
                        lReturn = CLng(oValue)
                    End If
                End If
            Next
        Catch ex As Exception

        End Try

        _Enum_GetMax = lReturn

        'Cleaning
        oValue = Nothing
    End Function

#End Region

#Region "Cpu"

    ''' <summary>
    ''' IntPtr.Size is the pointer size of the running process, so the result is 64 only for a
    ''' 64-bit process; a 32-bit process on 64-bit Windows still gets 32.
    ''' </summary>
    Public Function _Cpu_32Or64Bit() As Integer
        Dim iReturn As Integer

        If IntPtr.Size = 8 Then
            iReturn = 64    '64 bit machine
        Else
            iReturn = 32    '32 bit machine
        End If

        _Cpu_32Or64Bit = iReturn
    End Function

#End Region

#Region "Shortcut"

    ''' <summary>
    ''' Creates a shell shortcut at FilenameLink through the Windows Script Host object, pointing at
    ''' FilenameExecutable with the given arguments and description. An empty WorkingFolder is
    ''' replaced by what _GetFolder returns for the executable path. An empty IconName becomes the
    ''' executable with icon index 0, the first icon in that file. CreateShortcut loads an existing
    ''' shortcut at that path, so properties not set here keep their old values after Save. Returns
    ''' True after Save; any exception gives False.
    ''' </summary>
    Public Function _Shortcut_Create(ByVal Description As String, ByVal FilenameLink As String, ByVal FilenameExecutable As String, Optional ByVal Arguments As String = "", Optional ByVal WorkingFolder As String = "", Optional ByVal IconName As String = "") As Boolean
        Dim oWS As New WshShell
        Dim oShortcut As IWshShortcut

        Try
            If String.IsNullOrEmpty(WorkingFolder) Then
                WorkingFolder = _GetFolder(FilenameExecutable)
            End If
            If String.IsNullOrEmpty(IconName) Then
                IconName = FilenameExecutable + ",0"
            End If
            oShortcut = CType(oWS.CreateShortcut(FilenameLink), IWshShortcut)
            oShortcut.TargetPath = FilenameExecutable
            oShortcut.Arguments = Arguments
            oShortcut.Description = Description
            oShortcut.WorkingDirectory = WorkingFolder
            oShortcut.IconLocation = IconName
            oShortcut.Save()
            _Shortcut_Create = True
        Catch ex As Exception
            _Shortcut_Create = False
        End Try

        'Cleaning
        oWS = Nothing
    End Function

#End Region

#Region "Class"

    ''' <summary>
    ''' Polls a named memory-mapped area written by CMemoryFile_Writer and raises events with what
    ''' it decodes. The caller builds it with the writer's Mode and Size, then calls _Open with the
    ''' mapping name, which records the name even when it fails because the writer is not there yet,
    ''' and then calls _Start. From then on a one-shot timer opens the area if needed, reads it and
    ''' re-arms itself until _Stop. Parse mode follows the writer's ring of length-prefixed strings;
    ''' Bytes mode decodes the single headed message and reports it only when it changed.
    ''' </summary>
    Public Class CMemoryFile_Reader
        Implements IDisposable

        ''' <summary>
        ''' Must match the mode of the writer on the same mapping; the reader has no Direct mode.
        ''' </summary>
        Enum EnumMode As Integer
            [Parse]
            Bytes
        End Enum

#Region "Variable"

        ''' <summary>
        ''' All state of one reader. It is a Structure held in the Data field, so its members are
        ''' changed in place through that field.
        ''' </summary>
        Friend Structure DataStruct
            ''' <summary>
            ''' Name given to the last _Open; the timer reuses it to retry opening.
            ''' </summary>
            Dim MemoryName As String
            ''' <summary>
            ''' Payload capacity. In Bytes mode the constructor adds 6 header bytes, and DataArray
            ''' is sized from this value.
            ''' </summary>
            Dim Size As Long

            ''' <summary>
            ''' Set once the mapping itself is open. Together with OpenIsOpened it splits opening
            ''' into two steps, so a failed view creation is retried without reopening the mapping.
            ''' </summary>
            Dim OpenIsReady As Boolean
            Dim OpenIsOpened As Boolean
            Dim MemoryMappedFile As MemoryMappedFile
            Dim MemoryMappedViewAccessor As MemoryMappedViewAccessor
            ''' <summary>
            ''' Local copy of the whole view, refreshed by each _Read before decoding.
            ''' </summary>
            Dim DataArray() As Byte
            ''' <summary>
            ''' Parse mode: offset in the ring of the next length header to read.
            ''' </summary>
            Dim DataArrayPos As Long
            ''' <summary>
            ''' Parse mode: width in bytes of each length header and of the position trailer at the
            ''' end of the buffer.
            ''' </summary>
            Dim DataArrayLen As Integer
            ''' <summary>
            ''' Checked by the timer handler before it re-arms; _Stop clears it so the next pass
            ''' does not restart the timer.
            ''' </summary>
            Dim ThreadIsRunning As Boolean

            ''' <summary>
            ''' When True, the next Parse turn takes its start offset from the trailer the writer
            ''' keeps at the end of the buffer, instead of from DataArrayPos.
            ''' </summary>
            Dim FirstComme As Boolean
            Dim Mode As CMemoryFile_Reader.EnumMode
            ''' <summary>
            ''' Bytes mode: the message index and payload last reported, used to skip buffers that
            ''' have not changed.
            ''' </summary>
            Dim WithoutComme As DataStruct_withoutchecksum
        End Structure
        ''' <summary>
        ''' Holds the last reported Bytes-mode message: its index byte and a copy of its payload.
        ''' </summary>
        Friend Structure DataStruct_withoutchecksum
            Dim LastIndex As Byte
            Dim DataArray() As Byte
        End Structure

        Private m_IsDisposed As Boolean
        ''' <summary>
        ''' Raised after a Parse pass that decoded at least one string, with all strings of that
        ''' pass in order. The list is cleared as soon as the handlers return, so handlers must copy
        ''' anything they keep. Both events are raised on the timer's thread-pool thread, not on a
        ''' UI thread.
        ''' </summary>
        Public Event _evReceived(ByVal Value As List(Of String))
        ''' <summary>
        ''' Raised in Bytes mode when a changed message is found. The list holds only the payload
        ''' and is likewise cleared after the handlers return.
        ''' </summary>
        Public Event _evReceivedByte(ByVal Value As List(Of Byte))

        Private Data As DataStruct

        ''' <summary>
        ''' A System.Timers.Timer without a synchronizing object raises Elapsed on a thread-pool
        ''' thread, so the decoding and the events run there.
        ''' </summary>
        Private WithEvents tmrMain As System.Timers.Timer

#End Region

#Region "New/Dispose"

        ''' <summary>
        ''' Sizes the local buffer exactly as the writer's constructor does, so a reader and a
        ''' writer built with the same Mode and Size agree on buffer length and header width. A Size
        ''' of 0 or less becomes 16384. In Parse mode DataArrayLen is the number of bytes needed to
        ''' write Size in hex: 16384 is 4000 in hex, four digits, so 2 bytes; 255 is ff, so 1 byte;
        ''' 256 is 100, three digits rounded up to four, so 2 bytes. Bytes mode adds 6 bytes for the
        ''' header the writer puts in front of each message.
        ''' </summary>
        Public Sub New(ByVal Mode As EnumMode, ByVal Size As Long)
            Dim sTempLenght As String

            ' A one-byte placeholder, so the Bytes-mode comparison can read a Length before any
            ' message has been reported. The first real message differs from it in any case,
            ' because the writer's index is never 0.
            ReDim Data.WithoutComme.DataArray(0)

            Data.Mode = Mode
            Data.Size = Size

            If Data.Size <= 0 Then
                Data.Size = 16384
            End If

            Select Case Mode
                Case CMemoryFile_Reader.EnumMode.Parse
                    Data.DataArrayPos = 0

                    sTempLenght = Data.Size.ToString("x")
                    ' The division yields a Double that is assigned to an Integer. The sum is
                    ' always even, so no rounding happens.
                    Data.DataArrayLen = ((sTempLenght.Length Mod 2) + sTempLenght.Length) / 2
                Case CMemoryFile_Reader.EnumMode.Bytes
                    Data.Size += 6
            End Select

            ReDim Data.DataArray(Data.Size - 1)
            tmrMain = New System.Timers.Timer
            ' A one-shot timer: the Elapsed handler re-enables it after each pass while the reader
            ' runs, so passes are spaced by the interval measured from the end of the previous
            ' one. It starts disabled, and _Start enables it.
            tmrMain.AutoReset = False
            tmrMain.Interval = 500
            tmrMain.Enabled = False

            sTempLenght = Nothing
            ' A new reader first synchronises from the writer's trailer rather than from offset 0.
            Data.FirstComme = True
        End Sub

        ''' <summary>
        ''' Releases the timer and the mapping. A second call does nothing, because m_IsDisposed is
        ''' already set.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            System.GC.SuppressFinalize(Me)
        End Sub

        Private Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_IsDisposed Then
                _CleanHard()
                Me.m_IsDisposed = True
            End If
        End Sub

#End Region

#Region "Control"

        ''' <summary>
        ''' The timer is stopped and released before the mapping is closed, so no new poll starts
        ''' against a closed view. Afterwards _Start, _Stop and the interval property would fail on
        ''' the released timer, so the object cannot be reused.
        ''' </summary>
        Private Sub _CleanHard()
            If Not tmrMain Is Nothing Then
                Try
                    tmrMain.Enabled = False
                    tmrMain.Dispose()
                Catch ex As Exception

                End Try
                tmrMain = Nothing
            End If

            _Close()

            Try
                Data.DataArray = Nothing
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Setting FirstComme makes the first Parse pass after a start resynchronise from the
        ''' writer's trailer. Messages written while the reader was stopped are therefore skipped,
        ''' except the most recent one.
        ''' </summary>
        Public Sub _Start()
            Data.ThreadIsRunning = True
            Data.FirstComme = True
            tmrMain.Enabled = True
        End Sub

        ''' <summary>
        ''' ThreadIsRunning is cleared first, so a pass that is already running does not re-arm the
        ''' timer when it finishes.
        ''' </summary>
        Public Sub _Stop()
            Data.ThreadIsRunning = False
            tmrMain.Enabled = False
        End Sub

#End Region

#Region "Property"

        ''' <summary>
        ''' The polling interval in milliseconds, 500 by default. The timer rejects zero or negative
        ''' values with an exception.
        ''' </summary>
        Public Property _CheckFileChangeInterval() As Integer
            Get
                Return CInt(tmrMain.Interval)
            End Get
            Set(ByVal value As Integer)
                tmrMain.Interval = value
            End Set
        End Property

#End Region

#Region "Open/Exist/Close"

        ''' <summary>
        ''' Opens in two steps, each done only if it has not succeeded yet: first the existing
        ''' mapping by name, then a view over the whole local buffer. OpenExisting fails while no
        ''' writer has created the mapping; the name is stored beforehand so the timer can retry.
        ''' Returns whether a view is open.
        ''' </summary>
        Public Function _Open(ByVal MemoryName As String) As Boolean
            Data.MemoryName = MemoryName

            If Not Data.OpenIsReady Then
                Try
                    Data.MemoryMappedFile = MemoryMappedFile.OpenExisting(MemoryName)
                    Data.OpenIsReady = True
                Catch ex As Exception

                End Try
            End If

            If Not Data.OpenIsOpened AndAlso Data.OpenIsReady Then
                Try
                    ' The view length is DataArray.Length, so it must not exceed the mapping the
                    ' writer created; equal Mode and Size on both sides keep the two lengths the
                    ' same.
                    Data.MemoryMappedViewAccessor = Data.MemoryMappedFile.CreateViewAccessor(0, Data.DataArray.Length)
                    Data.OpenIsOpened = True
                Catch ex As Exception

                End Try
            End If

            Return Data.OpenIsOpened
        End Function

        ''' <summary>
        ''' Checks whether a mapping with that name exists by opening it and disposing it at once,
        ''' so the check holds nothing open. Any failure reads as False.
        ''' </summary>
        Public Function _Exist(ByVal Name As String) As Boolean
            Dim bReturn As Boolean = False

            Try
                With MemoryMappedFile.OpenExisting(Name)
                    bReturn = True
                    .Dispose()
                End With
            Catch ex As Exception

            End Try

            Return bReturn
        End Function

        Public Function _IsOpen() As Boolean
            Return Data.OpenIsOpened
        End Function

        ''' <summary>
        ''' The flags are cleared first, so _IsOpen reports closed even if a dispose below throws.
        ''' The view is released before the mapping it belongs to.
        ''' </summary>
        Public Sub _Close()
            Data.OpenIsOpened = False
            Data.OpenIsReady = False
            Try
                If Not Data.MemoryMappedViewAccessor Is Nothing Then
                    Data.MemoryMappedViewAccessor.Dispose()
                End If
            Catch ex As Exception

            End Try
            Data.MemoryMappedViewAccessor = Nothing
            Try
                If Not Data.MemoryMappedFile Is Nothing Then
                    Data.MemoryMappedFile.Dispose()
                End If
            Catch ex As Exception

            End Try
            Data.MemoryMappedFile = Nothing

        End Sub

#End Region

#Region "Read"

        ''' <summary>
        ''' Copies the whole view into the local buffer and decodes it. Any exception, such as one
        ''' from a closed view, skips the pass without notice.
        ''' </summary>
        Public Sub _Read()
            If _IsOpen() Then
                Try
                    Data.MemoryMappedViewAccessor.ReadArray(Of Byte)(0, Data.DataArray, 0, Data.DataArray.Length)
                    _Read_Disassemble()
                Catch ex As Exception

                End Try
            End If
        End Sub

        ''' <summary>
        ''' Decodes the local buffer according to Mode and raises the matching event.
        ''' </summary>
        Private Sub _Read_Disassemble()
            Dim iCount As Integer
            Dim iPosWork As Long
            Dim iPos As Long
            Dim iPosEnd As Long
            Dim bFind As Boolean
            Dim iLenConvert As Integer
            Dim sTemp As String
            Dim iTempWork As Long
            Dim iLenght As Long
            Dim sValue As String
            Dim bCommand As Byte
            Dim bUpdateList As Boolean
            Dim bData() As Byte = New Byte() {}
            Dim aValueByte As New List(Of Byte)
            Dim aValue As New List(Of String)

            Select Case Data.Mode
                Case CMemoryFile_Reader.EnumMode.Parse
                    ' Parse layout written by CMemoryFile_Writer: the last DataArrayLen bytes
                    ' hold, most significant byte first, the offset where the writer's latest
                    ' message starts. The rest is a ring of messages, each a DataArrayLen-byte
                    ' big-endian length followed by that many UTF-8 bytes, and after the newest
                    ' message the writer leaves a length made of zero bytes. Each turn of this
                    ' loop reads one message at DataArrayPos, and a zero length means everything
                    ' written so far has been read.
                    Do
                        bFind = False
                        ' FirstComme is cleared at once, so the trailer is read only on the first
                        ' turn after construction, a start, or a backlog reset.
                        If Data.FirstComme Then
                            Data.FirstComme = False
                            sTemp = String.Empty
                            ' Builds the trailer as hex text, most significant byte first, and
                            ' parses it: trailer bytes 01 and 2C give offset 300.
                            For iCount = Data.DataArrayLen To 1 Step -1
                                sTemp += Data.DataArray(Data.DataArray.Length - iCount).ToString("x").PadLeft(2, "0"c)
                            Next
                            Data.DataArrayPos = CInt("&H0" + sTemp)
                        End If
                        sTemp = String.Empty 'Last index
                        ' iPosEnd is where the ring ends and the trailer begins; offsets wrap to 0
                        ' there.
                        iPosEnd = Data.DataArray.Length - Data.DataArrayLen
                        iPosWork = Data.DataArrayPos
                        'Get index
                        For iCount = 1 To Data.DataArrayLen
                            ' Each header byte is read at the wrapped position, so a header split
                            ' across the end of the ring is joined correctly. The header text is
                            ' parsed like the trailer: bytes 00 and 02 give a length of 2.
                            sTemp = sTemp + Data.DataArray(iPosWork).ToString("x").PadLeft(2, "0"c)
                            If Not (Data.DataArray(iPosWork) = &H0) Then
                                bFind = True
                            End If
                            iPosWork += 1
                            If iPosWork >= iPosEnd Then
                                iPosWork = 0
                            End If
                        Next
                        ' Example with Size 16384, so a width of 2 and a ring ending at 16382: a
                        ' writer that put Hi at offset 0 wrote 00 02, the two bytes of Hi, then 00
                        ' 00. The reader reads header 00 02, copies the two payload bytes and
                        ' moves to offset 4, where the zero header ends the pass.
                        If bFind Then
                            iLenConvert = CInt("&H0" + sTemp)
                            iPos = iPosWork
                            If iPos >= iPosEnd Then
                                iPos -= iPosEnd
                            End If
                            Erase bData
                            ReDim bData(iLenConvert - 1)
                            Data.DataArrayPos = iPos
                            iTempWork = 0
                            Do
                                ' If the payload fits before the ring end, it is copied in one
                                ' piece. Otherwise the part up to the end is copied, the remaining
                                ' length is reduced, and copying continues from offset 0. Example:
                                ' offset 16380 and length 5 in a ring ending at 16382 copy 2
                                ' bytes, then 3 bytes from offset 0, leaving DataArrayPos at 3.
                                If Data.DataArrayPos + iLenConvert - 1 < iPosEnd Then
                                    Array.Copy(Data.DataArray, Data.DataArrayPos, bData, iTempWork, iLenConvert)
                                    Data.DataArrayPos += iLenConvert
                                    If Data.DataArrayPos >= iPosEnd Then 'Peak
                                        Data.DataArrayPos -= iPosEnd
                                    End If
                                    Exit Do
                                Else
                                    iLenght = iPosEnd - Data.DataArrayPos
                                    Array.Copy(Data.DataArray, Data.DataArrayPos, bData, iTempWork, iLenght)
                                    iLenConvert = CInt(iLenConvert - iLenght)
                                    iTempWork += iLenght
                                    Data.DataArrayPos = 0
                                End If
                            Loop
                            ' Payloads are decoded as UTF-8, the encoding the writer's string
                            ' _Write uses.
                            sValue = Text.Encoding.UTF8.GetString(bData)
                            aValue.Add(sValue)
                            ' If one pass gathers more than 1000 strings, they are dropped and the
                            ' next turn jumps to the writer's latest message through the trailer.
                            ' A reader far behind therefore skips the backlog instead of raising
                            ' it.
                            If aValue.Count > 1000 Then
                                aValue.Clear()
                                Data.FirstComme = True
                            End If
                        End If
                    Loop While bFind
                    ' The event is raised once per pass, with every string found, and only when
                    ' there is at least one.
                    If aValue.Count > 0 Then
                        RaiseEvent _evReceived(aValue)
                    End If
                ' Bytes layout: byte 0 is the writer's message index, byte 1 the width of the
                ' length field, then the payload length as a BitConverter Int32, then the payload,
                ' then zero padding to the end of the buffer.
                Case CMemoryFile_Reader.EnumMode.Bytes
                    Data.FirstComme = False
                    aValueByte.AddRange(Data.DataArray)
                    bCommand = aValueByte(0)
                    ' The width byte is 4 when it comes from the writer, and ToInt32 reads the
                    ' first four of those bytes.
                    iLenght = aValueByte(1)
                    Erase bData
                    ReDim bData(iLenght - 1)
                    For iCount = 0 To bData.Length - 1
                        bData(iCount) = aValueByte(iCount + 2)
                    Next
                    iLenConvert = BitConverter.ToInt32(bData, 0)
                    ' Removes the header, which is width plus 2 bytes, and drops the padding
                    ' beyond the stated length, leaving only the payload. Example: with Size 100
                    ' the buffer is 106 bytes, and a header of 1, 4 and length 3 leaves three
                    ' payload bytes.
                    aValueByte.RemoveRange(0, iLenght + 2)
                    If aValueByte.Count - iLenConvert > 0 Then
                        aValueByte.RemoveRange(iLenConvert, aValueByte.Count - iLenConvert)
                    End If
                    bUpdateList = False
                    ' A message is reported when its index or any payload byte differs from the
                    ' last one reported, so re-reading an unchanged buffer at each poll raises
                    ' nothing. The writer moves the index on with each write, so a rewrite of
                    ' identical bytes carries a new index and is reported.
                    If Data.WithoutComme.LastIndex <> bCommand Then
                        bUpdateList = True
                    ElseIf Data.WithoutComme.DataArray.Length <> aValueByte.Count Then
                        bUpdateList = True
                    Else
                        For iCount = 0 To aValueByte.Count - 1
                            If Data.WithoutComme.DataArray(iCount) <> aValueByte(iCount) Then
                                bUpdateList = True
                                Exit For
                            End If
                        Next
                    End If
                    If bUpdateList Then
                        Data.WithoutComme.LastIndex = bCommand
                        Erase Data.WithoutComme.DataArray
                        ' A copy of the payload is kept before the event is raised, so clearing
                        ' the event's list afterwards does not affect the next comparison.
                        Data.WithoutComme.DataArray = aValueByte.ToArray
                        RaiseEvent _evReceivedByte(aValueByte)
                    End If
            End Select

            'Cleaning
            Erase bData
            aValueByte.Clear()
            aValue.Clear()
            aValue = Nothing
            aValueByte = Nothing
            sTemp = Nothing
            sValue = Nothing
        End Sub

        ''' <summary>
        ''' One poll pass. The timer is disabled while the pass works, and the mapping is reopened
        ''' by name if it is not open, for example while the writer has not yet created it. The
        ''' buffer is then read and decoded, and the timer is re-armed only while the reader runs
        ''' and the timer still exists. Exceptions in either part are swallowed, so an exception in
        ''' one pass does not stop the polling.
        ''' </summary>
        Private Sub tmrMain_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrMain.Elapsed
            Dim sName As String = Nothing

            Try
                tmrMain.Enabled = False
                If Not _IsOpen() AndAlso Not String.IsNullOrEmpty(Data.MemoryName) Then
                    sName = Data.MemoryName
                    _Open(sName)
                End If
                _Read()
            Catch ex As Exception

            End Try

            Try
                If Data.ThreadIsRunning AndAlso Not tmrMain Is Nothing Then
                    tmrMain.Enabled = True
                End If
            Catch ex As Exception

            End Try

            'Cleaning
            sName = Nothing
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Owns a named memory-mapped area, creating it if needed, and writes payloads into it in one
    ''' of three layouts. CMemoryFile_Reader decodes Parse and Bytes, and this class's own _Read
    ''' decodes Bytes and Direct. Each write encodes into a local buffer the size of the whole area,
    ''' then copies the whole buffer into the view. A non-persisted mapping exists only while some
    ''' handle to it is open, so readers find it only while this writer or another holder keeps it
    ''' open.
    ''' </summary>
    Public Class CMemoryFile_Writer
        Implements IDisposable

        ''' <summary>
        ''' Parse keeps a ring of length-prefixed messages, Bytes keeps one message behind a header,
        ''' and Direct keeps only the raw payload. The mode must match that of the reader.
        ''' </summary>
        Enum EnumMode As Integer
            [Parse]
            Bytes
            Direct
        End Enum

#Region "Variable"

        Friend Structure DataStruct
            Dim MemoryName As String
            Dim Size As Long

            Dim OpenIsReady As Boolean
            Dim OpenIsOpened As Boolean
            Dim MemoryMappedFile As MemoryMappedFile
            Dim MemoryMappedViewAccessor As MemoryMappedViewAccessor
            Dim DataArray() As Byte
            ''' <summary>
            ''' Parse mode: offset in the ring where the next message's length header goes, which is
            ''' also where the previous message's zero terminator sits.
            ''' </summary>
            Dim DataArrayPos As Long
            ''' <summary>
            ''' Parse mode: width in bytes of the length headers and of the position trailer.
            ''' </summary>
            Dim DataArrayLen As Integer

            Dim Mode As CMemoryFile_Writer.EnumMode
            ''' <summary>
            ''' Bytes mode: index of the last message written, cycling from 1 to 253, so it is never
            ''' 0.
            ''' </summary>
            Dim LastIndex As Byte
        End Structure

        Private m_IsDisposed As Boolean
        Private Data As DataStruct

#End Region

#Region "New/Dispose"

        ''' <summary>
        ''' Same sizing as the reader's constructor; both must be built with equal Mode and Size so
        ''' the buffers, the mapping capacity and the header width agree. Direct mode keeps Size as
        ''' given.
        ''' </summary>
        Public Sub New(ByVal Mode As EnumMode, ByVal Size As Long)
            Dim sTempLenght As String

            Data.Mode = Mode
            Data.Size = Size

            If Data.Size <= 0 Then
                Data.Size = 16384
            End If

            Select Case Data.Mode
                Case CMemoryFile_Writer.EnumMode.Parse
                    Data.DataArrayPos = 0 'Memory position
                    sTempLenght = Data.Size.ToString("x") 'Size to string

                    Data.DataArrayLen = ((sTempLenght.Length Mod 2) + sTempLenght.Length) / 2
                Case CMemoryFile_Writer.EnumMode.Bytes
                    Data.Size += 6
            End Select

            ReDim Data.DataArray(Data.Size - 1)

            sTempLenght = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            System.GC.SuppressFinalize(Me)
        End Sub

        Private Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_IsDisposed Then
                _CleanHard()
                Me.m_IsDisposed = True
            End If
        End Sub


        ''' <summary>
        ''' Closes the view and the mapping and drops the local buffer. Any later write returns
        ''' False, because _IsOpen is False and reopening needs the buffer's length.
        ''' </summary>
        Private Sub _CleanHard()
            _Close()

            Try
                Data.DataArray = Nothing
            Catch ex As Exception

            End Try
        End Sub

#End Region

#Region "Write"

        ''' <summary>
        ''' Encodes the text as UTF-8 and writes it. An empty or Nothing Value becomes an empty
        ''' array, which the byte overload accepts as a successful write that changes nothing.
        ''' </summary>
        Public Function _Write(ByVal Value As String) As Boolean
            Dim bData() As Byte = New Byte() {}

            If Not String.IsNullOrEmpty(Value) Then
                bData = Text.Encoding.UTF8.GetBytes(Value)
            End If

            _Write = _Write(bData)

            'Cleaning
            bData = Nothing
        End Function

#End Region

#Region "Open/Exist/Close"

        ''' <summary>
        ''' Creates the mapping with Size as its capacity, or opens it if it already exists, then
        ''' creates a view over the whole local buffer; each step is repeated only if it has not yet
        ''' succeeded. In Bytes mode Size already includes the 6 header bytes, so the capacity
        ''' equals the buffer length. Returns whether a view is open.
        ''' </summary>
        Public Function _Open(ByVal MemoryName As String) As Boolean
            Data.MemoryName = MemoryName

            If Not Data.OpenIsReady Then
                Try
                    Data.MemoryMappedFile = MemoryMappedFile.CreateOrOpen(MemoryName, Data.Size)
                    Data.OpenIsReady = True
                Catch ex As Exception

                End Try
            End If

            If Not Data.OpenIsOpened AndAlso Data.OpenIsReady Then
                Try
                    Data.MemoryMappedViewAccessor = Data.MemoryMappedFile.CreateViewAccessor(0, Data.DataArray.Length)
                    Data.OpenIsOpened = True
                Catch ex As Exception

                End Try

            End If

            Return Data.OpenIsOpened
        End Function

        ''' <summary>
        ''' Same existence check as the reader's: open by name and dispose at once.
        ''' </summary>
        Public Function _Exist(ByVal Name As String) As Boolean
            Dim bReturn As Boolean = False

            Try
                With MemoryMappedFile.OpenExisting(Name)
                    bReturn = True
                    .Dispose()
                End With
            Catch ex As Exception

            End Try

            Return bReturn
        End Function

        Public Function _IsOpen() As Boolean
            Return Data.OpenIsOpened
        End Function

        ''' <summary>
        ''' The flags are cleared first, and the view is released before its mapping. Once no handle
        ''' to the mapping remains anywhere, the named mapping is gone and a reader's OpenExisting
        ''' fails.
        ''' </summary>
        Public Sub _Close()
            Data.OpenIsOpened = False
            Data.OpenIsReady = False
            Try
                If Not Data.MemoryMappedViewAccessor Is Nothing Then
                    Data.MemoryMappedViewAccessor.Dispose()
                End If
            Catch ex As Exception

            End Try
            Data.MemoryMappedViewAccessor = Nothing
            Try
                If Not Data.MemoryMappedFile Is Nothing Then
                    Data.MemoryMappedFile.Dispose()
                End If
            Catch ex As Exception

            End Try
            Data.MemoryMappedFile = Nothing
        End Sub

#End Region

#Region "Write"

        ''' <summary>
        ''' Encodes vArray into the local buffer according to Mode and, if that succeeds, copies the
        ''' whole buffer into the view at offset 0. Returns False when not open, when the payload is
        ''' longer than Size or encoding fails, or on an exception such as a Nothing array. An empty
        ''' array returns True without writing.
        ''' </summary>
        Public Function _Write(ByVal vArray() As Byte) As Boolean
            If _IsOpen() Then
                Try
                    If vArray.Length > 0 Then
                        If _Write_Code(vArray) Then
                            Data.MemoryMappedViewAccessor.WriteArray(Of Byte)(0, Data.DataArray, 0, Data.DataArray.Length)
                        Else
                            ' Exit Function leaves the implicit return value at False.
                            Exit Function
                        End If
                    End If

                    Return True
                Catch ex As Exception

                End Try
            End If

            Return False
        End Function

        ''' <summary>
        ''' Copies vArray into the view at StartIndex with no encoding, outside the layout the Mode
        ''' defines, and patches the local buffer at the same offsets to keep it in step. Bytes past
        ''' the end of the local buffer are not patched. An empty array counts as success, while
        ''' Nothing, a closed view or a write beyond the view's capacity gives False.
        ''' </summary>
        Public Function _Write(ByVal vArray() As Byte, ByVal StartIndex As Integer) As Boolean
            Dim StartIndexWork As Integer

            If _IsOpen() Then

                Try
                    If vArray.Length > 0 Then
                        For StartIndexWork = 0 To vArray.Length - 1
                            If StartIndex + StartIndexWork >= Data.DataArray.Count Then
                                Exit For
                            End If
                            Data.DataArray(StartIndex + StartIndexWork) = vArray(StartIndexWork)
                        Next

                        Data.MemoryMappedViewAccessor.WriteArray(Of Byte)(StartIndex, vArray, 0, vArray.Length)

                        Return True
                    Else
                        Return True
                    End If
                Catch ex As Exception

                End Try
            End If

            Return False
        End Function

#End Region

#Region "Read"

        ''' <summary>
        ''' Reads the whole view and decodes it according to Mode. Returns Nothing when not open, on
        ''' an exception, or in Parse mode, which has no decoding here.
        ''' </summary>
        Public Function _Read() As Byte()
            Dim oData() As Byte = New Byte() {}
            Dim aReturn() As Byte = Nothing

            If _IsOpen() Then
                Try
                    ' Reading goes into a fresh array, so the local encoding buffer used by writes
                    ' is left untouched.
                    ReDim oData(Data.DataArray.Length - 1)

                    Data.MemoryMappedViewAccessor.ReadArray(Of Byte)(0, oData, 0, oData.Length)

                    aReturn = _Read_Decode(oData)
                Catch ex As Exception

                End Try
            End If

            'Cleaning
            oData = Nothing

            Return aReturn
        End Function

        ''' <summary>
        ''' Bytes mode strips the header (index byte, width byte, Int32 length) and the zero
        ''' padding, returning only the payload. Direct mode returns the whole buffer including
        ''' trailing padding, because that layout stores no length. Example: with Size 100 after
        ''' writing three bytes, Bytes mode returns those three bytes and Direct mode returns all
        ''' 100.
        ''' </summary>
        Private Function _Read_Decode(ByVal vArray() As Byte) As Byte()
            Dim aValueReturn() As Byte = Nothing
            Dim iIndex As Integer
            Dim iLenght As Integer
            Dim bLength As Long
            Dim bCommand As Byte
            Dim aValueBack() As Byte = New Byte() {}
            Dim aValue As New List(Of Byte)
            Dim aValue2 As New List(Of String)

            Select Case Data.Mode
                Case CMemoryFile_Writer.EnumMode.Bytes
                    aValue.AddRange(vArray)
                    bCommand = aValue(0)
                    bLength = aValue(1)

                    Erase aValueBack
                    ReDim aValueBack(bLength - 1)
                    For iIndex = 0 To aValueBack.Length - 1
                        aValueBack(iIndex) = aValue(iIndex + 2)
                    Next
                    iLenght = BitConverter.ToInt32(aValueBack, 0)
                    aValue.RemoveRange(0, bLength + 2)
                    If aValue.Count - iLenght > 0 Then
                        aValue.RemoveRange(iLenght, aValue.Count - iLenght)
                    End If
                    aValueReturn = aValue.ToArray
                Case CMemoryFile_Writer.EnumMode.Direct
                    aValue.AddRange(vArray)
                    aValueReturn = aValue.ToArray
                Case CMemoryFile_Writer.EnumMode.Parse

            End Select

            'Cleaning
            Erase aValueBack
            aValue.Clear()
            aValue2.Clear()
            aValue2 = Nothing
            aValue = Nothing

            Return aValueReturn
        End Function

#End Region

#Region "Convert"

        ''' <summary>
        ''' Encodes vArray into the local buffer for the current Mode and returns True on success. A
        ''' payload longer than Size is refused in every mode. In Parse mode that limit also
        ''' guarantees the length fits in the DataArrayLen-byte header.
        ''' </summary>
        Private Function _Write_Code(ByVal vArray() As Byte) As Boolean
            Dim sCrashList As String = Nothing
            Dim iIndex As Integer
            Dim bIsOk As Boolean
            Dim iLast As Integer
            Dim aValue As New List(Of Byte)
            Dim iLenconvert_MAX As Long
            Dim iTemp As Long
            Dim aValueBack() As Byte
            Dim aTemp() As Byte = New Byte() {}

            Try
                If vArray.Length <= Data.Size Then
                    Select Case Data.Mode
                        Case CMemoryFile_Writer.EnumMode.Parse
                            ' The trailer comes first: the offset where this message will start is
                            ' written, most significant byte first in DataArrayLen bytes, at the
                            ' end of the buffer, so a reader that synchronises later starts at
                            ' this latest message. Example: offset 300 with a width of 2 gives
                            ' 012c, written as bytes 01 and 2C.
                            sCrashList = Data.DataArrayPos.ToString("x").PadLeft(Data.DataArrayLen * 2, "0"c)
                            For iIndex = 0 To sCrashList.Length - 1 Step 2
                                aValue.Add(CByte("&H0" + sCrashList.Substring(iIndex, 2)))
                            Next
                            Array.Copy(aValue.ToArray, 0, Data.DataArray, Data.DataArray.Length - Data.DataArrayLen, aValue.Count)
                            iLast = Data.DataArray.Length - Data.DataArrayLen
                            aValue.Clear()
                            ' Then the message itself: the payload length in the same width and
                            ' byte order, the payload, and DataArrayLen zero bytes that tell the
                            ' reader nothing follows.
                            sCrashList = vArray.Length.ToString("x").PadLeft(Data.DataArrayLen * 2, "0"c)
                            For iIndex = 0 To sCrashList.Length - 1 Step 2
                                aValue.Add(CByte("&H0" + sCrashList.Substring(iIndex, 2)))
                            Next
                            aValue.AddRange(vArray)
                            For iIndex = 1 To Data.DataArrayLen
                                aValue.Add(0)
                            Next
                            Erase aValueBack
                            aValueBack = New Byte() {}
                            aValueBack = aValue.ToArray

                            iTemp = 0

                            ' Copies the message into the ring from DataArrayPos, splits it at
                            ' iLast (the start of the trailer) and continues at offset 0. Example
                            ' with iLast 16382: a 6-byte message at 16380 puts 2 bytes at the end
                            ' and 4 at offset 0, leaving DataArrayPos at 2.
                            Do
                                iLenconvert_MAX = aValueBack.Length - iTemp

                                If Data.DataArrayPos + iLenconvert_MAX > iLast Then 'Memory overflow, fix overhang
                                    iLenconvert_MAX = iLast - Data.DataArrayPos
                                    Array.Copy(aValueBack, iTemp, Data.DataArray, Data.DataArrayPos, iLenconvert_MAX)
                                    iTemp += iLenconvert_MAX
                                    Data.DataArrayPos = 0
                                Else
                                    Array.Copy(aValue.ToArray, iTemp, Data.DataArray, Data.DataArrayPos, iLenconvert_MAX)
                                    ' DataArrayPos stops on the zero terminator rather than after
                                    ' it, so the next message's header overwrites the terminator
                                    ' and the ring stays one unbroken chain. Example: Hi written
                                    ' at offset 0 takes 6 bytes with a width of 2, and the next
                                    ' message starts at offset 4.
                                    Data.DataArrayPos += iLenconvert_MAX - Data.DataArrayLen
                                    If Data.DataArrayPos >= iLast Then
                                        Data.DataArrayPos -= iLast
                                    End If
                                    ' After a wrap that left less than the terminator at the
                                    ' start, the terminator begins before the end of the ring.
                                    If Data.DataArrayPos < 0 Then Data.DataArrayPos += iLast
                                    Exit Do 'Message put into memory.
                                End If
                            Loop
                            bIsOk = True
                        Case CMemoryFile_Writer.EnumMode.Bytes
                            ' The index moves on with each Bytes write, running from 1 to 253
                            ' (&HFD) and then back to 1; the reader compares it to notice new
                            ' messages.
                            Data.LastIndex += 1
                            If Data.LastIndex > &HFD Then
                                Data.LastIndex = 1
                            End If
                            ' BitConverter gives the Int32 length as 4 bytes in the machine's byte
                            ' order, and the width byte records that 4. The message therefore
                            ' reads: index, 4, four length bytes, payload.
                            aTemp = BitConverter.GetBytes(vArray.Length)
                            aValue.Clear()
                            aValue.Add(Data.LastIndex)
                            aValue.Add(aTemp.Length)
                            aValue.AddRange(aTemp)
                            aValue.AddRange(vArray)
                            ' The message is padded with zeros, or cut, to exactly the buffer
                            ' length, so the whole buffer is overwritten and no bytes of a longer
                            ' earlier message remain. Example: Size 100 gives a 106-byte buffer,
                            ' and 3 payload bytes behind the 6-byte header leave 97 zeros. ReDim's
                            ' upper bound makes the padding one byte longer than the gap, and the
                            ' trim below removes that extra byte.
                            If aValue.Count < Data.DataArray.Length Then
                                Erase aTemp
                                ReDim aTemp(Data.DataArray.Length - aValue.Count)
                                aValue.AddRange(aTemp)
                            End If
                            If aValue.Count > Data.DataArray.Length Then
                                aValue.RemoveRange(Data.DataArray.Length, aValue.Count - Data.DataArray.Length)
                            End If
                            Erase aValueBack
                            aValueBack = New Byte() {}
                            aValueBack = aValue.ToArray
                            Array.Copy(aValueBack, 0, Data.DataArray, 0, Data.DataArray.Length)
                            bIsOk = True
                        Case CMemoryFile_Writer.EnumMode.Direct
                            ' Direct mode writes only the payload, from offset 0, padded with
                            ' zeros to the buffer length. No length is stored, so a reader cannot
                            ' tell trailing zeros in the payload from the padding.
                            aValue.AddRange(vArray)
                            If aValue.Count < Data.DataArray.Length Then
                                Erase aTemp
                                ReDim aTemp(Data.DataArray.Length - aValue.Count)
                                aValue.AddRange(aTemp)
                            End If
                            If aValue.Count > Data.DataArray.Length Then
                                aValue.RemoveRange(Data.DataArray.Length, aValue.Count - Data.DataArray.Length)
                            End If
                            Erase aValueBack
                            aValueBack = New Byte() {}
                            aValueBack = aValue.ToArray
                            Array.Copy(aValueBack, 0, Data.DataArray, 0, Data.DataArray.Length)
                            bIsOk = True
                    End Select
                End If
            Catch ex As Exception

            End Try

            'Cleaning
            Erase aTemp
            Erase aValueBack
            aValue.Clear()
            aValue = Nothing
            sCrashList = Nothing
            Return bIsOk
        End Function

#End Region

    End Class

#End Region

End Module
End Namespace
