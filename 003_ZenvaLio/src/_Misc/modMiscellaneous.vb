' Gathers general helpers for a Windows desktop program, plus two classes that pass data between
' processes through a named memory-mapped file. The helpers load images without keeping their
' files open, turn an enum into a WMI class name for WQL queries, resolve and compare IPv4
' addresses, and read or write the text of other windows through user32 messages. They also find
' processes, get enum bounds and create shortcuts. CMemoryFile_Writer frames each payload into a
' private buffer the size of the map and copies that whole buffer to the view; CMemoryFile_Reader
' polls the same name on a timer, unframes with the same layout and raises events. Both sides must
' be built with the same Size and a matching mode, and the reader's timer keeps retrying the open
' until the writer has created the map.
Imports System.Runtime.InteropServices
Imports System.Net.NetworkInformation
Imports System.Reflection
Imports ZenvaLio._File.modFile
Imports System.Management

Namespace _Misc
    Public Module modMiscellaneous

#Region "Varie1 (Image, ...)"
        ''' <summary>
        ''' Short form that always asks for the existence check first; it returns Nothing for an
        ''' empty name, a missing file or data that fails to load as an image, and failures inside
        ''' the read come back as Nothing rather than as exceptions.
        ''' </summary>
        Public Function _Image_Load(ByVal Filename As String) As Drawing.Image
            Return _Image_Load(Filename, True)
        End Function
        ''' <summary>
        ''' With bCheckExist False the existence test in _File.modFile is skipped, and a missing
        ''' file is caught only when the FileStream fails to open inside the Try. Errors from
        ''' opening, copying or decoding are swallowed, so the caller learns of any failure only
        ''' through a Nothing result and must check for it before using the image.
        ''' </summary>
        Public Function _Image_Load(ByVal Filename As String, ByVal bCheckExist As Boolean) As Drawing.Image
            Dim f As System.IO.FileStream = Nothing
            Dim bExist As Boolean

            ' The function name acts as the result variable, so presetting it to Nothing makes
            ' every path that loads nothing, including an empty name, return Nothing.
            _Image_Load = Nothing
            If Not String.IsNullOrEmpty(Filename) Then
                If bCheckExist Then
                    bExist = _File.modFile._Exist(Filename)
                Else
                    bExist = True
                End If
                If bExist Then
                    Try
                        ' ReadWrite sharing lets the file be read while another process holds it
                        ' open for writing.
                        ' The image reads its stream for as long as it lives, so it gets its own copy
                        ' in memory and the file is closed below.
                        f = New System.IO.FileStream(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                        Dim oMemory As New IO.MemoryStream
                        f.CopyTo(oMemory)
                        _Image_Load = Image.FromStream(oMemory)
                    Catch ex As Exception

                    End Try
                    ' Close file
                    If Not f Is Nothing Then
                        ' Close and Dispose are both attempted; an exception from Close is ignored
                        ' and Dispose still runs, so the file handle is released on every path
                        ' where the stream was opened.
                        Try
                            f.Close()
                        Catch ex As Exception

                        End Try
                        f.Dispose()
                    End If
                    f = Nothing
                End If
            End If
        End Function


        ''' <summary>
        ''' The copy is made entirely by the Nuclex ExpressionTreeCloner field-by-field deep clone;
        ''' which fields and references are followed is decided by that library, and T is inferred
        ''' from the argument, so the result has the argument's static type.
        ''' </summary>
        Public Function _Clone(Of T)(ByVal obj As T) As T
            _Clone = Nuclex.Support.Cloning.ExpressionTreeCloner.DeepFieldClone(obj)
        End Function

        ''' <summary>
        ''' Value is turned into a Double before multiplying, so Value * 100 cannot overflow Long
        ''' and the division keeps its fraction; the quotient is capped at 100 but not floored, then
        ''' narrowed to Single. Example: 30 of 120 gives 3000 / 120 = 25; 150 of 120 gives 125,
        ''' returned as 100; a negative Value stays negative. MaxValue 0 divides by zero in Double:
        ''' a positive Value gives Infinity, capped to 100, and a zero Value gives NaN, which
        ''' Math.Min passes through.
        ''' </summary>
        Public Function _Percentage_Calculate(ByVal Value As Long, ByVal MaxValue As Long) As Single
            Return Math.Min((CDbl(Value) * 100) / MaxValue, 100)
        End Function

        ''' <summary>
        ''' oObj is late bound, so any object with a Cursor property, such as a Form or Control,
        ''' works, and one without it raises a run-time error to the caller. The return tells
        ''' whether the wait cursor was already showing before this call; passing that value back
        ''' later restores the earlier state when it was either the wait or the default cursor,
        ''' since False always sets Cursors.Default.
        ''' </summary>
        Public Function _Mouse_WaitCursor(ByVal oObj As Object, ByVal bWait As Boolean) As Boolean
            ' Return the status of mouse cursor before
            Dim bIsWait As Boolean

            ' Check
            bIsWait = oObj.Cursor.Equals(Cursors.WaitCursor)
            If bWait Then
                oObj.Cursor = Cursors.WaitCursor
            Else
                oObj.Cursor = Cursors.Default
            End If
            Return bIsWait
        End Function

#End Region

#Region "Wmi, Ip, Process"
        ''' <summary>
        ''' Maps each EnumWmi member to its WMI class name, which is the member name with the Win32_
        ''' prefix; members named _1394 drop their leading underscore, which exists because a VB
        ''' identifier cannot start with a digit. A value without a Case, such as an integer cast to
        ''' EnumWmi outside 0 to 341, gives an empty string, and both query functions then skip the
        ''' query and return an empty array. A member added to the enum needs its own Case here or
        ''' it behaves the same way.
        ''' </summary>
        Public Function _Wmi_GetStr(ByVal Type As EnumWmi) As String
            Dim sData As String = ""

            Select Case Type
                Case EnumWmi._1394Controller
                    sData = "Win32_1394Controller"
                Case EnumWmi._1394ControllerDevice
                    sData = "Win32_1394ControllerDevice"
                Case EnumWmi.Account
                    sData = "Win32_Account"
                Case EnumWmi.AccountSID
                    sData = "Win32_AccountSID"
                Case EnumWmi.ACE
                    sData = "Win32_ACE"
                Case EnumWmi.ActionCheck
                    sData = "Win32_ActionCheck"
                Case EnumWmi.AllocatedResource
                    sData = "Win32_AllocatedResource"
                Case EnumWmi.ApplicationCommandLine
                    sData = "Win32_ApplicationCommandLine"
                Case EnumWmi.ApplicationService
                    sData = "Win32_ApplicationService"
                Case EnumWmi.AssociatedBattery
                    sData = "Win32_AssociatedBattery"
                Case EnumWmi.AssociatedProcessorMemory
                    sData = "Win32_AssociatedProcessorMemory"
                Case EnumWmi.BaseBoard
                    sData = "Win32_BaseBoard"
                Case EnumWmi.BaseService
                    sData = "Win32_BaseService"
                Case EnumWmi.Battery
                    sData = "Win32_Battery"
                Case EnumWmi.Binary
                    sData = "Win32_Binary"
                Case EnumWmi.BindImageAction
                    sData = "Win32_BindImageAction"
                Case EnumWmi.BIOS
                    sData = "Win32_BIOS"
                Case EnumWmi.BootConfiguration
                    sData = "Win32_BootConfiguration"
                Case EnumWmi.Bus
                    sData = "Win32_Bus"
                Case EnumWmi.CacheMemory
                    sData = "Win32_CacheMemory"
                Case EnumWmi.CDROMDrive
                    sData = "Win32_CDROMDrive"
                Case EnumWmi.CheckCheck
                    sData = "Win32_CheckCheck"
                Case EnumWmi.CIMLogicalDeviceCIMDataFile
                    sData = "Win32_CIMLogicalDeviceCIMDataFile"
                Case EnumWmi.ClassicCOMApplicationClasses
                    sData = "Win32_ClassicCOMApplicationClasses"
                Case EnumWmi.ClassicCOMClass
                    sData = "Win32_ClassicCOMClass"
                Case EnumWmi.ClassicCOMClassSetting
                    sData = "Win32_ClassicCOMClassSetting"
                Case EnumWmi.ClassicCOMClassSettings
                    sData = "Win32_ClassicCOMClassSettings"
                Case EnumWmi.ClassInfoAction
                    sData = "Win32_ClassInfoAction"
                Case EnumWmi.ClientApplicationSetting
                    sData = "Win32_ClientApplicationSetting"
                Case EnumWmi.CodecFile
                    sData = "Win32_CodecFile"
                Case EnumWmi.COMApplication
                    sData = "Win32_COMApplication"
                Case EnumWmi.COMApplicationClasses
                    sData = "Win32_COMApplicationClasses"
                Case EnumWmi.COMApplicationSettings
                    sData = "Win32_COMApplicationSettings"
                Case EnumWmi.COMClass
                    sData = "Win32_COMClass"
                Case EnumWmi.ComClassAutoEmulator
                    sData = "Win32_ComClassAutoEmulator"
                Case EnumWmi.ComClassEmulator
                    sData = "Win32_ComClassEmulator"
                Case EnumWmi.CommandLineAccess
                    sData = "Win32_CommandLineAccess"
                Case EnumWmi.ComponentCategory
                    sData = "Win32_ComponentCategory"
                Case EnumWmi.ComputerSystem
                    sData = "Win32_ComputerSystem"
                Case EnumWmi.ComputerSystemProcessor
                    sData = "Win32_ComputerSystemProcessor"
                Case EnumWmi.ComputerSystemProduct
                    sData = "Win32_ComputerSystemProduct"
                Case EnumWmi.COMSetting
                    sData = "Win32_COMSetting"
                Case EnumWmi.Condition
                    sData = "Win32_Condition"
                Case EnumWmi.CreateFolderAction
                    sData = "Win32_CreateFolderAction"
                Case EnumWmi.CurrentProbe
                    sData = "Win32_CurrentProbe"
                Case EnumWmi.DCOMApplication
                    sData = "Win32_DCOMApplication"
                Case EnumWmi.DCOMApplicationAccessAllowedSetting
                    sData = "Win32_DCOMApplicationAccessAllowedSetting"
                Case EnumWmi.DCOMApplicationLaunchAllowedSetting
                    sData = "Win32_DCOMApplicationLaunchAllowedSetting"
                Case EnumWmi.DCOMApplicationSetting
                    sData = "Win32_DCOMApplicationSetting"
                Case EnumWmi.DependentService
                    sData = "Win32_DependentService"
                Case EnumWmi.Desktop
                    sData = "Win32_Desktop"
                Case EnumWmi.DesktopMonitor
                    sData = "Win32_DesktopMonitor"
                Case EnumWmi.DeviceBus
                    sData = "Win32_DeviceBus"
                Case EnumWmi.DeviceMemoryAddress
                    sData = "Win32_DeviceMemoryAddress"
                Case EnumWmi.DeviceSettings
                    sData = "Win32_DeviceSettings"
                Case EnumWmi.Directory
                    sData = "Win32_Directory"
                Case EnumWmi.DirectorySpecification
                    sData = "Win32_DirectorySpecification"
                Case EnumWmi.DiskDrive
                    sData = "Win32_DiskDrive"
                Case EnumWmi.DiskDriveToDiskPartition
                    sData = "Win32_DiskDriveToDiskPartition"
                Case EnumWmi.DiskPartition
                    sData = "Win32_DiskPartition"
                Case EnumWmi.DisplayConfiguration
                    sData = "Win32_DisplayConfiguration"
                Case EnumWmi.DisplayControllerConfiguration
                    sData = "Win32_DisplayControllerConfiguration"
                Case EnumWmi.DMAChannel
                    sData = "Win32_DMAChannel"
                Case EnumWmi.DriverVXD
                    sData = "Win32_DriverVXD"
                Case EnumWmi.DuplicateFileAction
                    sData = "Win32_DuplicateFileAction"
                Case EnumWmi.Environment
                    sData = "Win32_Environment"
                Case EnumWmi.EnvironmentSpecification
                    sData = "Win32_EnvironmentSpecification"
                Case EnumWmi.ExtensionInfoAction
                    sData = "Win32_ExtensionInfoAction"
                Case EnumWmi.Fan
                    sData = "Win32_Fan"
                Case EnumWmi.FileSpecification
                    sData = "Win32_FileSpecification"
                Case EnumWmi.FloppyController
                    sData = "Win32_FloppyController"
                Case EnumWmi.FloppyDrive
                    sData = "Win32_FloppyDrive"
                Case EnumWmi.FontInfoAction
                    sData = "Win32_FontInfoAction"
                Case EnumWmi.Group
                    sData = "Win32_Group"
                Case EnumWmi.GroupUser
                    sData = "Win32_GroupUser"
                Case EnumWmi.HeatPipe
                    sData = "Win32_HeatPipe"
                Case EnumWmi.IDEController
                    sData = "Win32_IDEController"
                Case EnumWmi.IDEControllerDevice
                    sData = "Win32_IDEControllerDevice"
                Case EnumWmi.ImplementedCategory
                    sData = "Win32_ImplementedCategory"
                Case EnumWmi.InfraredDevice
                    sData = "Win32_InfraredDevice"
                Case EnumWmi.IniFileSpecification
                    sData = "Win32_IniFileSpecification"
                Case EnumWmi.InstalledSoftwareElement
                    sData = "Win32_InstalledSoftwareElement"
                Case EnumWmi.IRQResource
                    sData = "Win32_IRQResource"
                Case EnumWmi.Keyboard
                    sData = "Win32_Keyboard"
                Case EnumWmi.LaunchCondition
                    sData = "Win32_LaunchCondition"
                Case EnumWmi.LoadOrderGroup
                    sData = "Win32_LoadOrderGroup"
                Case EnumWmi.LoadOrderGroupServiceDependencies
                    sData = "Win32_LoadOrderGroupServiceDependencies"
                Case EnumWmi.LoadOrderGroupServiceMembers
                    sData = "Win32_LoadOrderGroupServiceMembers"
                Case EnumWmi.LogicalDisk
                    sData = "Win32_LogicalDisk"
                Case EnumWmi.LogicalDiskRootDirectory
                    sData = "Win32_LogicalDiskRootDirectory"
                Case EnumWmi.LogicalDiskToPartition
                    sData = "Win32_LogicalDiskToPartition"
                Case EnumWmi.LogicalFileAccess
                    sData = "Win32_LogicalFileAccess"
                Case EnumWmi.LogicalFileAuditing
                    sData = "Win32_LogicalFileAuditing"
                Case EnumWmi.LogicalFileGroup
                    sData = "Win32_LogicalFileGroup"
                Case EnumWmi.LogicalFileOwner
                    sData = "Win32_LogicalFileOwner"
                Case EnumWmi.LogicalFileSecuritySetting
                    sData = "Win32_LogicalFileSecuritySetting"
                Case EnumWmi.LogicalMemoryConfiguration
                    sData = "Win32_LogicalMemoryConfiguration"
                Case EnumWmi.LogicalProgramGroup
                    sData = "Win32_LogicalProgramGroup"
                Case EnumWmi.LogicalProgramGroupDirectory
                    sData = "Win32_LogicalProgramGroupDirectory"
                Case EnumWmi.LogicalProgramGroupItem
                    sData = "Win32_LogicalProgramGroupItem"
                Case EnumWmi.LogicalProgramGroupItemDataFile
                    sData = "Win32_LogicalProgramGroupItemDataFile"
                Case EnumWmi.LogicalShareAccess
                    sData = "Win32_LogicalShareAccess"
                Case EnumWmi.LogicalShareAuditing
                    sData = "Win32_LogicalShareAuditing"
                Case EnumWmi.LogicalShareSecuritySetting
                    sData = "Win32_LogicalShareSecuritySetting"
                Case EnumWmi.ManagedSystemElementResource
                    sData = "Win32_ManagedSystemElementResource"
                Case EnumWmi.MemoryArray
                    sData = "Win32_MemoryArray"
                Case EnumWmi.MemoryArrayLocation
                    sData = "Win32_MemoryArrayLocation"
                Case EnumWmi.MemoryDevice
                    sData = "Win32_MemoryDevice"
                Case EnumWmi.MemoryDeviceArray
                    sData = "Win32_MemoryDeviceArray"
                Case EnumWmi.MemoryDeviceLocation
                    sData = "Win32_MemoryDeviceLocation"
                Case EnumWmi.MethodParameterClass
                    sData = "Win32_MethodParameterClass"
                Case EnumWmi.MIMEInfoAction
                    sData = "Win32_MIMEInfoAction"
                Case EnumWmi.MotherboardDevice
                    sData = "Win32_MotherboardDevice"
                Case EnumWmi.MoveFileAction
                    sData = "Win32_MoveFileAction"
                Case EnumWmi.MSIResource
                    sData = "Win32_MSIResource"
                Case EnumWmi.NetworkAdapter
                    sData = "Win32_NetworkAdapter"
                Case EnumWmi.NetworkAdapterConfiguration
                    sData = "Win32_NetworkAdapterConfiguration"
                Case EnumWmi.NetworkAdapterSetting
                    sData = "Win32_NetworkAdapterSetting"
                Case EnumWmi.NetworkClient
                    sData = "Win32_NetworkClient"
                Case EnumWmi.NetworkConnection
                    sData = "Win32_NetworkConnection"
                Case EnumWmi.NetworkLoginProfile
                    sData = "Win32_NetworkLoginProfile"
                Case EnumWmi.NetworkProtocol
                    sData = "Win32_NetworkProtocol"
                Case EnumWmi.NTEventlogFile
                    sData = "Win32_NTEventlogFile"
                Case EnumWmi.NTLogEvent
                    sData = "Win32_NTLogEvent"
                Case EnumWmi.NTLogEventComputer
                    sData = "Win32_NTLogEventComputer"
                Case EnumWmi.NTLogEventLog
                    sData = "Win32_NTLogEventLog"
                Case EnumWmi.NTLogEventUser
                    sData = "Win32_NTLogEventUser"
                Case EnumWmi.ODBCAttribute
                    sData = "Win32_ODBCAttribute"
                Case EnumWmi.ODBCDataSourceAttribute
                    sData = "Win32_ODBCDataSourceAttribute"
                Case EnumWmi.ODBCDataSourceSpecification
                    sData = "Win32_ODBCDataSourceSpecification"
                Case EnumWmi.ODBCDriverAttribute
                    sData = "Win32_ODBCDriverAttribute"
                Case EnumWmi.ODBCDriverSoftwareElement
                    sData = "Win32_ODBCDriverSoftwareElement"
                Case EnumWmi.ODBCDriverSpecification
                    sData = "Win32_ODBCDriverSpecification"
                Case EnumWmi.ODBCSourceAttribute
                    sData = "Win32_ODBCSourceAttribute"
                Case EnumWmi.ODBCTranslatorSpecification
                    sData = "Win32_ODBCTranslatorSpecification"
                Case EnumWmi.OnBoardDevice
                    sData = "Win32_OnBoardDevice"
                Case EnumWmi.OperatingSystem
                    sData = "Win32_OperatingSystem"
                Case EnumWmi.OperatingSystemQFE
                    sData = "Win32_OperatingSystemQFE"
                Case EnumWmi.OSRecoveryConfiguration
                    sData = "Win32_OSRecoveryConfiguration"
                Case EnumWmi.PageFile
                    sData = "Win32_PageFile"
                Case EnumWmi.PageFileElementSetting
                    sData = "Win32_PageFileElementSetting"
                Case EnumWmi.PageFileSetting
                    sData = "Win32_PageFileSetting"
                Case EnumWmi.PageFileUsage
                    sData = "Win32_PageFileUsage"
                Case EnumWmi.ParallelPort
                    sData = "Win32_ParallelPort"
                Case EnumWmi.Patch
                    sData = "Win32_Patch"
                Case EnumWmi.PatchFile
                    sData = "Win32_PatchFile"
                Case EnumWmi.PatchPackage
                    sData = "Win32_PatchPackage"
                Case EnumWmi.PCMCIAController
                    sData = "Win32_PCMCIAController"
                Case EnumWmi.Perf
                    sData = "Win32_Perf"
                Case EnumWmi.PerfRawData
                    sData = "Win32_PerfRawData"
                Case EnumWmi.PerfRawData_ASP_ActiveServerPages
                    sData = "Win32_PerfRawData_ASP_ActiveServerPages"
                Case EnumWmi.PerfRawData_ASPNET_114322_ASPNETAppsv114322
                    sData = "Win32_PerfRawData_ASPNET_114322_ASPNETAppsv114322"
                Case EnumWmi.PerfRawData_ASPNET_114322_ASPNETv114322
                    sData = "Win32_PerfRawData_ASPNET_114322_ASPNETv114322"
                Case EnumWmi.PerfRawData_ASPNET_ASPNET
                    sData = "Win32_PerfRawData_ASPNET_ASPNET"
                Case EnumWmi.PerfRawData_ASPNET_ASPNETApplications
                    sData = "Win32_PerfRawData_ASPNET_ASPNETApplications"
                Case EnumWmi.PerfRawData_IAS_IASAccountingClients
                    sData = "Win32_PerfRawData_IAS_IASAccountingClients"
                Case EnumWmi.PerfRawData_IAS_IASAccountingServer
                    sData = "Win32_PerfRawData_IAS_IASAccountingServer"
                Case EnumWmi.PerfRawData_IAS_IASAuthenticationClients
                    sData = "Win32_PerfRawData_IAS_IASAuthenticationClients"
                Case EnumWmi.PerfRawData_IAS_IASAuthenticationServer
                    sData = "Win32_PerfRawData_IAS_IASAuthenticationServer"
                Case EnumWmi.PerfRawData_InetInfo_InternetInformationServicesGlobal
                    sData = "Win32_PerfRawData_InetInfo_InternetInformationServicesGlobal"
                Case EnumWmi.PerfRawData_MSDTC_DistributedTransactionCoordinator
                    sData = "Win32_PerfRawData_MSDTC_DistributedTransactionCoordinator"
                Case EnumWmi.PerfRawData_MSFTPSVC_FTPService
                    sData = "Win32_PerfRawData_MSFTPSVC_FTPService"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerAccessMethods
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerAccessMethods"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerBackupDevice
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerBackupDevice"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerBufferManager
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerBufferManager"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerBufferPartition
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerBufferPartition"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerCacheManager
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerCacheManager"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerDatabases
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerDatabases"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerGeneralStatistics
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerGeneralStatistics"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerLatches
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerLatches"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerLocks
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerLocks"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerMemoryManager
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerMemoryManager"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerReplicationAgents
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerReplicationAgents"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerReplicationDist
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerReplicationDist"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerReplicationLogreader
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerReplicationLogreader"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerReplicationMerge
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerReplicationMerge"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerReplicationSnapshot
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerReplicationSnapshot"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerSQLStatistics
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerSQLStatistics"
                Case EnumWmi.PerfRawData_MSSQLSERVER_SQLServerUserSettable
                    sData = "Win32_PerfRawData_MSSQLSERVER_SQLServerUserSettable"
                Case EnumWmi.PerfRawData_NETFramework_NETCLRExceptions
                    sData = "Win32_PerfRawData_NETFramework_NETCLRExceptions"
                Case EnumWmi.PerfRawData_NETFramework_NETCLRInterop
                    sData = "Win32_PerfRawData_NETFramework_NETCLRInterop"
                Case EnumWmi.PerfRawData_NETFramework_NETCLRJit
                    sData = "Win32_PerfRawData_NETFramework_NETCLRJit"
                Case EnumWmi.PerfRawData_NETFramework_NETCLRLoading
                    sData = "Win32_PerfRawData_NETFramework_NETCLRLoading"
                Case EnumWmi.PerfRawData_NETFramework_NETCLRLocksAndThreads
                    sData = "Win32_PerfRawData_NETFramework_NETCLRLocksAndThreads"
                Case EnumWmi.PerfRawData_NETFramework_NETCLRMemory
                    sData = "Win32_PerfRawData_NETFramework_NETCLRMemory"
                Case EnumWmi.PerfRawData_NETFramework_NETCLRRemoting
                    sData = "Win32_PerfRawData_NETFramework_NETCLRRemoting"
                Case EnumWmi.PerfRawData_NETFramework_NETCLRSecurity
                    sData = "Win32_PerfRawData_NETFramework_NETCLRSecurity"
                Case EnumWmi.PerfRawData_Outlook_Outlook
                    sData = "Win32_PerfRawData_Outlook_Outlook"
                Case EnumWmi.PerfRawData_PerfDisk_PhysicalDisk
                    sData = "Win32_PerfRawData_PerfDisk_PhysicalDisk"
                Case EnumWmi.PerfRawData_PerfNet_Browser
                    sData = "Win32_PerfRawData_PerfNet_Browser"
                Case EnumWmi.PerfRawData_PerfNet_Redirector
                    sData = "Win32_PerfRawData_PerfNet_Redirector"
                Case EnumWmi.PerfRawData_PerfNet_Server
                    sData = "Win32_PerfRawData_PerfNet_Server"
                Case EnumWmi.PerfRawData_PerfNet_ServerWorkQueues
                    sData = "Win32_PerfRawData_PerfNet_ServerWorkQueues"
                Case EnumWmi.PerfRawData_PerfOS_Cache
                    sData = "Win32_PerfRawData_PerfOS_Cache"
                Case EnumWmi.PerfRawData_PerfOS_Memory
                    sData = "Win32_PerfRawData_PerfOS_Memory"
                Case EnumWmi.PerfRawData_PerfOS_Objects
                    sData = "Win32_PerfRawData_PerfOS_Objects"
                Case EnumWmi.PerfRawData_PerfOS_PagingFile
                    sData = "Win32_PerfRawData_PerfOS_PagingFile"
                Case EnumWmi.PerfRawData_PerfOS_Processor
                    sData = "Win32_PerfRawData_PerfOS_Processor"
                Case EnumWmi.PerfRawData_PerfOS_System
                    sData = "Win32_PerfRawData_PerfOS_System"
                Case EnumWmi.PerfRawData_PerfProc_FullImage_Costly
                    sData = "Win32_PerfRawData_PerfProc_FullImage_Costly"
                Case EnumWmi.PerfRawData_PerfProc_Image_Costly
                    sData = "Win32_PerfRawData_PerfProc_Image_Costly"
                Case EnumWmi.PerfRawData_PerfProc_JobObject
                    sData = "Win32_PerfRawData_PerfProc_JobObject"
                Case EnumWmi.PerfRawData_PerfProc_JobObjectDetails
                    sData = "Win32_PerfRawData_PerfProc_JobObjectDetails"
                Case EnumWmi.PerfRawData_PerfProc_Process
                    sData = "Win32_PerfRawData_PerfProc_Process"
                Case EnumWmi.PerfRawData_PerfProc_ProcessAddressSpace_Costly
                    sData = "Win32_PerfRawData_PerfProc_ProcessAddressSpace_Costly"
                Case EnumWmi.PerfRawData_PerfProc_Thread
                    sData = "Win32_PerfRawData_PerfProc_Thread"
                Case EnumWmi.PerfRawData_PerfProc_ThreadDetails_Costly
                    sData = "Win32_PerfRawData_PerfProc_ThreadDetails_Costly"
                Case EnumWmi.PerfRawData_RemoteAccess_RASPort
                    sData = "Win32_PerfRawData_RemoteAccess_RASPort"
                Case EnumWmi.PerfRawData_RemoteAccess_RASTotal
                    sData = "Win32_PerfRawData_RemoteAccess_RASTotal"
                Case EnumWmi.PerfRawData_RSVP_ACSPerRSVPService
                    sData = "Win32_PerfRawData_RSVP_ACSPerRSVPService"
                Case EnumWmi.PerfRawData_Spooler_PrintQueue
                    sData = "Win32_PerfRawData_Spooler_PrintQueue"
                Case EnumWmi.PerfRawData_TapiSrv_Telephony
                    sData = "Win32_PerfRawData_TapiSrv_Telephony"
                Case EnumWmi.PerfRawData_Tcpip_ICMP
                    sData = "Win32_PerfRawData_Tcpip_ICMP"
                Case EnumWmi.PerfRawData_Tcpip_IP
                    sData = "Win32_PerfRawData_Tcpip_IP"
                Case EnumWmi.PerfRawData_Tcpip_NBTConnection
                    sData = "Win32_PerfRawData_Tcpip_NBTConnection"
                Case EnumWmi.PerfRawData_Tcpip_NetworkInterface
                    sData = "Win32_PerfRawData_Tcpip_NetworkInterface"
                Case EnumWmi.PerfRawData_Tcpip_TCP
                    sData = "Win32_PerfRawData_Tcpip_TCP"
                Case EnumWmi.PerfRawData_Tcpip_UDP
                    sData = "Win32_PerfRawData_Tcpip_UDP"
                Case EnumWmi.PerfRawData_W3SVC_WebService
                    sData = "Win32_PerfRawData_W3SVC_WebService"
                Case EnumWmi.PhysicalMemory
                    sData = "Win32_PhysicalMemory"
                Case EnumWmi.PhysicalMemoryArray
                    sData = "Win32_PhysicalMemoryArray"
                Case EnumWmi.PhysicalMemoryLocation
                    sData = "Win32_PhysicalMemoryLocation"
                Case EnumWmi.PNPAllocatedResource
                    sData = "Win32_PNPAllocatedResource"
                Case EnumWmi.PnPDevice
                    sData = "Win32_PnPDevice"
                Case EnumWmi.PnPEntity
                    sData = "Win32_PnPEntity"
                Case EnumWmi.PointingDevice
                    sData = "Win32_PointingDevice"
                Case EnumWmi.PortableBattery
                    sData = "Win32_PortableBattery"
                Case EnumWmi.PortConnector
                    sData = "Win32_PortConnector"
                Case EnumWmi.PortResource
                    sData = "Win32_PortResource"
                Case EnumWmi.POTSModem
                    sData = "Win32_POTSModem"
                Case EnumWmi.POTSModemToSerialPort
                    sData = "Win32_POTSModemToSerialPort"
                Case EnumWmi.PowerManagementEvent
                    sData = "Win32_PowerManagementEvent"
                Case EnumWmi.Printer
                    sData = "Win32_Printer"
                Case EnumWmi.PrinterConfiguration
                    sData = "Win32_PrinterConfiguration"
                Case EnumWmi.PrinterController
                    sData = "Win32_PrinterController"
                Case EnumWmi.PrinterDriverDll
                    sData = "Win32_PrinterDriverDll"
                Case EnumWmi.PrinterSetting
                    sData = "Win32_PrinterSetting"
                Case EnumWmi.PrinterShare
                    sData = "Win32_PrinterShare"
                Case EnumWmi.PrintJob
                    sData = "Win32_PrintJob"
                Case EnumWmi.PrivilegesStatus
                    sData = "Win32_PrivilegesStatus"
                Case EnumWmi.Process
                    sData = "Win32_Process"
                Case EnumWmi.Processor
                    sData = "Win32_Processor"
                Case EnumWmi.ProcessStartup
                    sData = "Win32_ProcessStartup"
                Case EnumWmi.Product
                    sData = "Win32_Product"
                Case EnumWmi.ProductCheck
                    sData = "Win32_ProductCheck"
                Case EnumWmi.ProductResource
                    sData = "Win32_ProductResource"
                Case EnumWmi.ProductSoftwareFeatures
                    sData = "Win32_ProductSoftwareFeatures"
                Case EnumWmi.ProgIDSpecification
                    sData = "Win32_ProgIDSpecification"
                Case EnumWmi.ProgramGroup
                    sData = "Win32_ProgramGroup"
                Case EnumWmi.ProgramGroupContents
                    sData = "Win32_ProgramGroupContents"
                Case EnumWmi.ProgramGroupOrItem
                    sData = "Win32_ProgramGroupOrItem"
                Case EnumWmi.Property
                    sData = "Win32_Property"
                Case EnumWmi.ProtocolBinding
                    sData = "Win32_ProtocolBinding"
                Case EnumWmi.PublishComponentAction
                    sData = "Win32_PublishComponentAction"
                Case EnumWmi.QuickFixEngineering
                    sData = "Win32_QuickFixEngineering"
                Case EnumWmi.Refrigeration
                    sData = "Win32_Refrigeration"
                Case EnumWmi.Registry
                    sData = "Win32_Registry"
                Case EnumWmi.RegistryAction
                    sData = "Win32_RegistryAction"
                Case EnumWmi.RemoveFileAction
                    sData = "Win32_RemoveFileAction"
                Case EnumWmi.RemoveIniAction
                    sData = "Win32_RemoveIniAction"
                Case EnumWmi.ReserveCost
                    sData = "Win32_ReserveCost"
                Case EnumWmi.ScheduledJob
                    sData = "Win32_ScheduledJob"
                Case EnumWmi.SCSIController
                    sData = "Win32_SCSIController"
                Case EnumWmi.SCSIControllerDevice
                    sData = "Win32_SCSIControllerDevice"
                Case EnumWmi.SecurityDescriptor
                    sData = "Win32_SecurityDescriptor"
                Case EnumWmi.SecuritySetting
                    sData = "Win32_SecuritySetting"
                Case EnumWmi.SecuritySettingAccess
                    sData = "Win32_SecuritySettingAccess"
                Case EnumWmi.SecuritySettingAuditing
                    sData = "Win32_SecuritySettingAuditing"
                Case EnumWmi.SecuritySettingGroup
                    sData = "Win32_SecuritySettingGroup"
                Case EnumWmi.SecuritySettingOfLogicalFile
                    sData = "Win32_SecuritySettingOfLogicalFile"
                Case EnumWmi.SecuritySettingOfLogicalShare
                    sData = "Win32_SecuritySettingOfLogicalShare"
                Case EnumWmi.SecuritySettingOfObject
                    sData = "Win32_SecuritySettingOfObject"
                Case EnumWmi.SecuritySettingOwner
                    sData = "Win32_SecuritySettingOwner"
                Case EnumWmi.SelfRegModuleAction
                    sData = "Win32_SelfRegModuleAction"
                Case EnumWmi.SerialPort
                    sData = "Win32_SerialPort"
                Case EnumWmi.SerialPortConfiguration
                    sData = "Win32_SerialPortConfiguration"
                Case EnumWmi.SerialPortSetting
                    sData = "Win32_SerialPortSetting"
                Case EnumWmi.Service
                    sData = "Win32_Service"
                Case EnumWmi.ServiceControl
                    sData = "Win32_ServiceControl"
                Case EnumWmi.ServiceSpecification
                    sData = "Win32_ServiceSpecification"
                Case EnumWmi.ServiceSpecificationService
                    sData = "Win32_ServiceSpecificationService"
                Case EnumWmi.SettingCheck
                    sData = "Win32_SettingCheck"
                Case EnumWmi.Share
                    sData = "Win32_Share"
                Case EnumWmi.ShareToDirectory
                    sData = "Win32_ShareToDirectory"
                Case EnumWmi.ShortcutAction
                    sData = "Win32_ShortcutAction"
                Case EnumWmi.ShortcutFile
                    sData = "Win32_ShortcutFile"
                Case EnumWmi.ShortcutSAP
                    sData = "Win32_ShortcutSAP"
                Case EnumWmi.SID
                    sData = "Win32_SID"
                Case EnumWmi.SMBIOSMemory
                    sData = "Win32_SMBIOSMemory"
                Case EnumWmi.SoftwareElement
                    sData = "Win32_SoftwareElement"
                Case EnumWmi.SoftwareElementAction
                    sData = "Win32_SoftwareElementAction"
                Case EnumWmi.SoftwareElementCheck
                    sData = "Win32_SoftwareElementCheck"
                Case EnumWmi.SoftwareElementCondition
                    sData = "Win32_SoftwareElementCondition"
                Case EnumWmi.SoftwareElementResource
                    sData = "Win32_SoftwareElementResource"
                Case EnumWmi.SoftwareFeature
                    sData = "Win32_SoftwareFeature"
                Case EnumWmi.SoftwareFeatureAction
                    sData = "Win32_SoftwareFeatureAction"
                Case EnumWmi.SoftwareFeatureCheck
                    sData = "Win32_SoftwareFeatureCheck"
                Case EnumWmi.SoftwareFeatureParent
                    sData = "Win32_SoftwareFeatureParent"
                Case EnumWmi.SoftwareFeatureSoftwareElements
                    sData = "Win32_SoftwareFeatureSoftwareElements"
                Case EnumWmi.SoundDevice
                    sData = "Win32_SoundDevice"
                Case EnumWmi.StartupCommand
                    sData = "Win32_StartupCommand"
                Case EnumWmi.SubDirectory
                    sData = "Win32_SubDirectory"
                Case EnumWmi.SystemAccount
                    sData = "Win32_SystemAccount"
                Case EnumWmi.SystemBIOS
                    sData = "Win32_SystemBIOS"
                Case EnumWmi.SystemBootConfiguration
                    sData = "Win32_SystemBootConfiguration"
                Case EnumWmi.SystemDesktop
                    sData = "Win32_SystemDesktop"
                Case EnumWmi.SystemDevices
                    sData = "Win32_SystemDevices"
                Case EnumWmi.SystemDriver
                    sData = "Win32_SystemDriver"
                Case EnumWmi.SystemDriverPNPEntity
                    sData = "Win32_SystemDriverPNPEntity"
                Case EnumWmi.SystemEnclosure
                    sData = "Win32_SystemEnclosure"
                Case EnumWmi.SystemLoadOrderGroups
                    sData = "Win32_SystemLoadOrderGroups"
                Case EnumWmi.SystemLogicalMemoryConfiguration
                    sData = "Win32_SystemLogicalMemoryConfiguration"
                Case EnumWmi.SystemMemoryResource
                    sData = "Win32_SystemMemoryResource"
                Case EnumWmi.SystemNetworkConnections
                    sData = "Win32_SystemNetworkConnections"
                Case EnumWmi.SystemOperatingSystem
                    sData = "Win32_SystemOperatingSystem"
                Case EnumWmi.SystemPartitions
                    sData = "Win32_SystemPartitions"
                Case EnumWmi.SystemProcesses
                    sData = "Win32_SystemProcesses"
                Case EnumWmi.SystemProgramGroups
                    sData = "Win32_SystemProgramGroups"
                Case EnumWmi.SystemResources
                    sData = "Win32_SystemResources"
                Case EnumWmi.SystemServices
                    sData = "Win32_SystemServices"
                Case EnumWmi.SystemSetting
                    sData = "Win32_SystemSetting"
                Case EnumWmi.SystemSlot
                    sData = "Win32_SystemSlot"
                Case EnumWmi.SystemSystemDriver
                    sData = "Win32_SystemSystemDriver"
                Case EnumWmi.SystemTimeZone
                    sData = "Win32_SystemTimeZone"
                Case EnumWmi.SystemUsers
                    sData = "Win32_SystemUsers"
                Case EnumWmi.TapeDrive
                    sData = "Win32_TapeDrive"
                Case EnumWmi.TemperatureProbe
                    sData = "Win32_TemperatureProbe"
                Case EnumWmi.Thread
                    sData = "Win32_Thread"
                Case EnumWmi.TimeZone
                    sData = "Win32_TimeZone"
                Case EnumWmi.Trustee
                    sData = "Win32_Trustee"
                Case EnumWmi.TypeLibraryAction
                    sData = "Win32_TypeLibraryAction"
                Case EnumWmi.UninterruptiblePowerSupply
                    sData = "Win32_UninterruptiblePowerSupply"
                Case EnumWmi.USBController
                    sData = "Win32_USBController"
                Case EnumWmi.USBControllerDevice
                    sData = "Win32_USBControllerDevice"
                Case EnumWmi.UserAccount
                    sData = "Win32_UserAccount"
                Case EnumWmi.UserDesktop
                    sData = "Win32_UserDesktop"
                Case EnumWmi.VideoConfiguration
                    sData = "Win32_VideoConfiguration"
                Case EnumWmi.VideoController
                    sData = "Win32_VideoController"
                Case EnumWmi.VideoSettings
                    sData = "Win32_VideoSettings"
                Case EnumWmi.VoltageProbe
                    sData = "Win32_VoltageProbe"
                Case EnumWmi.WMIElementSetting
                    sData = "Win32_WMIElementSetting"
                Case EnumWmi.WMISetting
                    sData = "Win32_WMISetting"
                Case Else
                    sData = ""
            End Select
            Return sData
        End Function

        ''' <summary>
        ''' Builds the WQL text SELECT Field FROM class, appends WHERE and Where when given, and
        ''' returns the matching instances themselves. Field and Where are pasted in unchanged, so
        ''' the caller must supply valid WQL, including quotes around string values. Example: Type
        ''' Processor, Field Name and no Where give SELECT Name FROM Win32_Processor. An unknown
        ''' Type, a bad query or a failing WMI call returns whatever was collected before the
        ''' failure, a zero-length array if nothing, never Nothing.
        ''' </summary>
        Public Function _Wmi_GetObject(ByVal Type As EnumWmi, Optional ByVal Field As String = "*", Optional ByVal Where As String = "") As System.Management.ManagementObject()
            Dim Str As String = ""
            Dim sName As String
            Dim mgmtSearcher As System.Management.ManagementObjectSearcher = Nothing
            Dim mgmtObj As System.Management.ManagementObject = Nothing
            Dim mgmtCollection As System.Management.ManagementObjectCollection = Nothing
            Dim mgmtObjList() As System.Management.ManagementObject = New System.Management.ManagementObject() {}

            sName = _Wmi_GetStr(Type)
            If Not String.IsNullOrEmpty(sName) Then
                ' An empty or Nothing Field falls back to every property, so the query text stays
                ' well formed.
                If String.IsNullOrEmpty(Field) Then
                    Field = "*"
                End If
                Str = "SELECT " & Field & " FROM " & sName
                If Not String.IsNullOrEmpty(Where) Then
                    Str &= " WHERE " & Where
                End If
                Try
                    mgmtSearcher = New System.Management.ManagementObjectSearcher(Str)
                    mgmtCollection = mgmtSearcher.Get
                    If Not mgmtCollection Is Nothing Then
                        For Each mgmtObj In mgmtCollection
                            ' The array grows by one element per instance: Length is the old
                            ' count, so ReDim Preserve to that upper bound adds exactly one slot,
                            ' whose index is Length - 1 afterwards. Each growth copies the array,
                            ' so the cost rises with the square of the instance count.
                            ReDim Preserve mgmtObjList(mgmtObjList.Length)
                            mgmtObjList(mgmtObjList.Length - 1) = mgmtObj
                            mgmtObj = Nothing
                        Next
                    End If
                Catch ex As Exception

                End Try

            End If

            ' The result is taken before the locals are cleared; setting mgmtObjList to Nothing
            ' afterwards only drops the local reference, not the array the caller receives.
            _Wmi_GetObject = mgmtObjList

            ' Clear
            Str = Nothing
            sName = Nothing
            mgmtObjList = Nothing

            mgmtObjList = Nothing

            ' Collection and searcher are disposed on every path, including a failed query, since
            ' each is checked for Nothing first.
            If Not mgmtCollection Is Nothing Then
                mgmtCollection.Dispose()
                mgmtCollection = Nothing
            End If

            If Not mgmtSearcher Is Nothing Then
                mgmtSearcher.Dispose()
                mgmtSearcher = Nothing
            End If
        End Function

        ''' <summary>
        ''' Runs the same query as _Wmi_GetObject but flattens every property of every instance into
        ''' one list of name and text pairs, in instance order and then property order. Instances
        ''' are not separated, so with several results the same names repeat once per instance and
        ''' the caller must split them by position.
        ''' </summary>
        Public Function _Wmi_Get(ByVal Type As EnumWmi, Optional ByVal Field As String = "*", Optional ByVal Where As String = "") As S_WmiInfo()
            Dim Str As String = ""
            Dim sName As String
            Dim i As Integer
            Dim mgmtSearcher As System.Management.ManagementObjectSearcher = Nothing
            Dim mgmtObj As System.Management.ManagementObject = Nothing
            Dim mgmtCollection As System.Management.ManagementObjectCollection = Nothing
            Dim mgmtProperty As Management.PropertyData = Nothing
            Dim mgmtPropertyList() As S_WmiInfo = New S_WmiInfo() {}
            Dim sData As String

            sName = _Wmi_GetStr(Type)
            If Not String.IsNullOrEmpty(sName) Then
                If String.IsNullOrEmpty(Field) Then
                    Field = "*"
                End If
                Str = "SELECT " & Field & " FROM " & sName
                If Not String.IsNullOrEmpty(Where) Then
                    Str &= " WHERE " & Where
                End If
                Try
                    mgmtSearcher = New System.Management.ManagementObjectSearcher(Str)
                    mgmtCollection = mgmtSearcher.Get
                    If Not mgmtCollection Is Nothing Then
                        For Each mgmtObj In mgmtCollection
                            For Each mgmtProperty In mgmtObj.Properties
                                ' A null property still adds an entry with an empty Value, so each
                                ' instance contributes one entry per property and positions stay
                                ' aligned between instances.
                                If mgmtProperty.Value Is Nothing Then
                                    ReDim Preserve mgmtPropertyList(mgmtPropertyList.Length)
                                    With mgmtPropertyList(mgmtPropertyList.Length - 1)
                                        .Name = mgmtProperty.Name
                                        .Value = ""
                                    End With
                                Else
                                    sData = ""
                                    Try
                                        ' A ToString that throws leaves the value as an empty
                                        ' string instead of aborting the whole query.
                                        sData = mgmtProperty.Value.ToString
                                    Catch ex As Exception

                                    End Try

                                    ' An array's ToString returns its type name, such as
                                    ' System.String[], so text starting with SYSTEM. after
                                    ' trimming and upper-casing marks a value to expand. Its
                                    ' elements are joined with space, comma, space through
                                    ' late-bound length and indexing. Example: a string array
                                    ' holding a and b becomes a , b; an empty array becomes an
                                    ' empty string. If the value has no length or cannot be
                                    ' indexed, the Catch stores the value itself.
                                    If sData.TrimStart.ToUpper.StartsWith("SYSTEM.") Then
                                        Try
                                            If mgmtProperty.Value.length > 0 Then
                                                sData = ""
                                                For i = 0 To mgmtProperty.Value.length - 1
                                                    If i > 0 Then
                                                        sData = sData & " , "
                                                    End If
                                                    sData = sData & mgmtProperty.Value(i)
                                                Next
                                            Else
                                                sData = ""
                                            End If
                                        Catch ex As Exception
                                            sData = mgmtProperty.Value
                                        End Try
                                    End If
                                    ReDim Preserve mgmtPropertyList(mgmtPropertyList.Length)
                                    With mgmtPropertyList(mgmtPropertyList.Length - 1)
                                        .Name = mgmtProperty.Name
                                        .Value = sData
                                    End With
                                End If
                                mgmtProperty = Nothing
                            Next
                            mgmtObj = Nothing
                        Next
                    End If
                Catch ex As Exception

                End Try

            End If

            ' As in _Wmi_GetObject, the result is fixed before the locals are cleared and the
            ' collection and searcher are disposed on every path; a failure part way through
            ' returns the entries gathered so far.
            _Wmi_Get = mgmtPropertyList

            ' Clear
            Str = Nothing
            sData = Nothing
            sName = Nothing
            mgmtPropertyList = Nothing

            mgmtPropertyList = Nothing

            If Not mgmtCollection Is Nothing Then
                mgmtCollection.Dispose()
                mgmtCollection = Nothing
            End If

            If Not mgmtSearcher Is Nothing Then
                mgmtSearcher.Dispose()
                mgmtSearcher = Nothing
            End If
        End Function

        Public Sub _Ip_GetIPv4(ByVal oIP As Net.IPEndPoint, ByRef Address As String)
            ' bOk starts True and means a host lookup is still needed; only a usable InterNetwork
            ' endpoint clears it.
            Dim bOk As Boolean = True
            Dim iIndex As Integer

            ' Check
            Try
                Select Case oIP.AddressFamily
                    Case Net.Sockets.AddressFamily.InterNetwork
                        Address = oIP.Address.ToString
                        bOk = False     ' Address is already InterNetwork
                End Select
            Catch ex As Exception

            End Try

            ' If not found, search the local host
            Try
                If bOk OrElse String.Compare(Address, "0.0.0.0") = 0 Then
                    Dim IpHost As Net.IPHostEntry 'So we can get the ip of the computer itself for the program
                    IpHost = Net.Dns.GetHostEntry(Environment.MachineName)

                    ' FindIndex returns -1 when the host lists only IPv6 addresses, leaving
                    ' Address untouched; otherwise the first IPv4 address in DNS order is taken.
                    iIndex = Array.FindIndex(IpHost.AddressList, Function(x As Net.IPAddress) x.AddressFamily = Net.Sockets.AddressFamily.InterNetwork)
                    If iIndex >= 0 Then
                        Address = IpHost.AddressList(iIndex).ToString
                    End If

                    ' Clear
                    IpHost = Nothing
                End If
            Catch ex As Exception

            End Try
        End Sub

        Public Function _Ip_GetAddressNetwork(ByVal Address As String, ByVal Port As Long) As Net.EndPoint
            Dim Result As Net.EndPoint = Nothing
            Dim iIndex As Integer
            Dim Ip As System.Net.IPAddress = Nothing
            ' Family starts as Unknown, so a string that fails to parse lands in Case Else and is
            ' treated as a host name.
            Dim Family As System.Net.Sockets.AddressFamily = Net.Sockets.AddressFamily.Unknown

            If Net.IPAddress.TryParse(Address, Ip) Then
                Family = Ip.AddressFamily
            End If
            Select Case Family
                Case System.Net.Sockets.AddressFamily.InterNetwork
                    Result = New System.Net.IPEndPoint(Ip, Port)
                Case Else
                    Dim iAdd As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(Address)

                    iIndex = Array.FindIndex(iAdd.AddressList, Function(x As Net.IPAddress) x.AddressFamily = Net.Sockets.AddressFamily.InterNetwork)
                    If iIndex >= 0 Then
                        Result = New System.Net.IPEndPoint(iAdd.AddressList(iIndex), Port)
                    End If

                    ' Clear
                    iAdd = Nothing
            End Select

            _Ip_GetAddressNetwork = Result

            ' Clear
            Result = Nothing
            Ip = Nothing
        End Function

        Public Function _Ip_AddressIsSame(ByVal ReferenceAddress As String, ByVal AddressToCheck As String) As Boolean
            Dim r, i As Integer
            Dim aVal1() As String = New String() {}
            Dim aVal2() As String = New String() {}
            Dim bData As Boolean

            ' Explode on point
            aVal1 = ReferenceAddress.Split(".")
            r = aVal1.Length
            If r < 4 Then
                r = aVal1.Length
                ' ReDim Preserve to upper bound 3 gives four slots; each added slot receives 0,
                ' stored as the text 0 in the String array.
                ReDim Preserve aVal1(3)
                For i = r To aVal1.Length - 1
                    aVal1(i) = 0
                Next
            End If

            aVal2 = AddressToCheck.Split(".")
            r = aVal2.Length
            If r < 4 Then
                r = aVal2.Length
                ReDim Preserve aVal2(3)
                For i = r To aVal2.Length - 1
                    aVal2(i) = 0
                Next
            End If

            ' Check ip
            bData = True
            For i = 0 To aVal1.Length - 1
                ' Val reads only the leading number, so 255, 255 with surrounding spaces, or 255
                ' followed by letters all count as a wildcard.
                If Val(aVal1(i)) = 255 Then
                    ' Skip check
                Else
                    ' Non-wildcard parts must match as exact strings; the first mismatch ends the
                    ' loop with False.
                    If aVal2(i) <> aVal1(i) Then
                        bData = False
                        Exit For
                    End If
                End If
            Next

            _Ip_AddressIsSame = bData

            ' Clear
            aVal1 = Nothing
            aVal2 = Nothing
        End Function

        ''' <summary>
        ''' Replaces every &lt; with (chr60) and every &gt; with (chr62), so the result holds no
        ''' angle brackets; _Ip_StringUnPrepare turns the tokens back. Example: a&lt;b&gt; becomes
        ''' a(chr60)b(chr62). Text that already contains the literal token (chr60) or (chr62) comes
        ''' back from the pair as an angle bracket, so the round trip is exact only for text without
        ''' those tokens.
        ''' </summary>
        Public Function _Ip_StringPrepare(ByVal Value As String) As String
            Dim sData As New System.Text.StringBuilder

            sData.Append(Value)
            sData.Replace("<", "(chr60)")
            sData.Replace(">", "(chr62)")
            _Ip_StringPrepare = sData.ToString
            ' ToString has already produced an independent string, so clearing the builder does
            ' not change the returned value.
            sData.Clear()
            sData = Nothing
        End Function

        ''' <summary>
        ''' Inverse of _Ip_StringPrepare: each (chr60) becomes &lt; and each (chr62) becomes &gt;,
        ''' in that order.
        ''' </summary>
        Public Function _Ip_StringUnPrepare(ByVal Value As String) As String
            Dim sData As New System.Text.StringBuilder

            sData.Append(Value)
            sData.Replace("(chr60)", "<")
            sData.Replace("(chr62)", ">")
            _Ip_StringUnPrepare = sData.ToString
            sData.Clear()
            sData = Nothing
        End Function

        Public Function _Ip_AddressFromBroadcast(ByVal BroadcastAddress As String, ByVal LocalAddress As String) As String
            Dim i, u As Integer
            Dim bData As Boolean
            Dim Result As String
            Dim aBroadcast() As String = New String() {}
            Dim aLocal() As String = New String() {}
            Dim ipArray() As Net.IPAddress = New Net.IPAddress() {}

            ' Get ipv4 address
            Try
                If String.IsNullOrEmpty(LocalAddress) Then
                    ' An empty LocalAddress is replaced by the first IPv4 address of this host;
                    ' _Ip_LocalAddress returns Nothing on failure, FindIndex then throws and the
                    ' Catch returns the full broadcast address.
                    ipArray = _Ip_LocalAddress()
                    i = Array.FindIndex(ipArray, Function(x As Net.IPAddress) x.AddressFamily = Net.Sockets.AddressFamily.InterNetwork)
                    If i >= 0 Then
                        LocalAddress = ipArray(i).ToString
                    End If
                End If

                ' The broadcast address must have 4 parameters
                If String.IsNullOrEmpty(BroadcastAddress) Then
                    ' An empty template counts as zero parts, which the padding below turns into
                    ' four 255 parts.
                    u = 0
                Else
                    aBroadcast = BroadcastAddress.Split(".")
                    u = aBroadcast.Length
                End If

                ' If numeric or x
                bData = True
                For i = 0 To u - 1
                    ' IsNumeric accepts any number text, so the check rejects only parts that are
                    ' neither numbers nor x; the range of a numeric part is not tested.
                    If Not IsNumeric(aBroadcast(i)) Then
                        If String.Compare(aBroadcast(i), "x", True) <> 0 Then
                            bData = False
                            Exit For
                        End If
                    End If
                Next

                ' Padding happens only for a valid template; a template with four or more parts
                ' keeps its own length.
                If u < 4 Then
                    If bData Then
                        ReDim Preserve aBroadcast(3)
                        For i = u To aBroadcast.Length - 1
                            ' 255 is stored as the text 255 in the String array.
                            aBroadcast(i) = 255
                        Next
                    End If
                End If


                ' If numeric or x
                If bData Then
                    aLocal = LocalAddress.Split(".")

                    For i = 0 To aBroadcast.Length - 1
                        Select Case aBroadcast(i).ToLower
                            Case "x"
                                aBroadcast(i) = aLocal(i)
                            Case Else
                                ' Do nothing
                        End Select
                    Next
                    ' Parts are joined back with dots; numeric parts keep their original text, so
                    ' 010 stays 010.
                    Result = String.Join(".", aBroadcast)
                Else
                    ' Address has problem
                    Result = BroadcastAddress
                End If
            Catch ex As Exception
                Result = Net.IPAddress.Broadcast.ToString
            End Try

            ' Return result
            _Ip_AddressFromBroadcast = Result

            ' Clear
            aBroadcast = Nothing
            aLocal = Nothing
            ipArray = Nothing
            Result = Nothing
        End Function

        ''' <summary>
        ''' Returns every address the DNS entry of this host's name lists, IPv4 and IPv6 mixed in
        ''' DNS order. Any failure returns Nothing rather than an empty array, so callers must test
        ''' for Nothing before using the result.
        ''' </summary>
        Public Function _Ip_LocalAddress() As System.Net.IPAddress()
            Dim hostname As String
            Dim ipAddresses() As System.Net.IPAddress

            Try
                hostname = System.Net.Dns.GetHostName()
                ipAddresses = System.Net.Dns.GetHostEntry(hostname).AddressList
            Catch ex As Exception
                ipAddresses = Nothing
            End Try

            Return ipAddresses
        End Function

        ''' <summary>
        ''' Opens a slot in the tab order at oControl's TabIndex by adding one to the TabIndex of
        ''' every other child of oControlParent whose index is equal or higher. Example: oControl at
        ''' 2 among siblings at 0, 1, 2 and 3 leaves 0 and 1 and moves the others to 3 and 4, so
        ''' oControl holds 2 alone. Controls are told apart by window handle, and reading Handle
        ''' creates the handle of any control that has none yet. If oControl is Nothing, the handle
        ''' stays IntPtr.Zero and the index 0, so every child moves up by one.
        ''' </summary>
        Public Sub _Control_ModifyTabIndexValue(ByRef oControlParent As Windows.Forms.Control, ByVal oControl As Windows.Forms.Control)
            Dim X As Integer
            Dim iTab As Integer
            Dim iNew As Integer
            Dim bData As Boolean
            Dim hwnd As IntPtr

            If Not oControlParent Is Nothing Then
                ' Save handle
                With oControlParent
                    Try
                        hwnd = oControl.Handle
                        iTab = oControl.TabIndex
                    Catch ex As Exception

                    End Try

                    Try
                        ' Use it for detect result
                        For X = 0 To .Controls.Count - 1
                            ' bData is reset for each child so that a child whose Handle or
                            ' TabIndex throws is skipped instead of being judged by the previous
                            ' child's index.
                            bData = False
                            With .Controls.Item(X)
                                Try
                                    If hwnd <> .Handle Then
                                        Try
                                            iNew = .TabIndex
                                            bData = True
                                        Catch ex As Exception

                                        End Try
                                    End If
                                Catch ex As Exception

                                End Try
                                If bData Then
                                    ' iTab is read once before the loop, so raising a sibling does
                                    ' not move the threshold; each child is compared with
                                    ' oControl's original index.
                                    If iNew >= iTab Then
                                        Try
                                            .TabIndex += 1
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                            End With
                        Next X
                    Catch ex As Exception

                    End Try
                End With
            End If

        End Sub

        ''' <summary>
        ''' Returns the physical address of the first network interface, in list order, that is up
        ''' and of type Ethernet, as PhysicalAddress.ToString gives it: hex digits without
        ''' separators. The loop stops at the first such interface even when its address is empty,
        ''' so the result is then an empty string and later interfaces are not tried.
        ''' GetAllNetworkInterfaces is called anew for each test, so each call enumerates the
        ''' adapters again and the code relies on the order being the same each time.
        ''' </summary>
        Public Function _MACAddress_Get() As String
            Dim i As Integer
            Dim sData As String = ""

            _MACAddress_Get = ""
            For i = 0 To NetworkInterface.GetAllNetworkInterfaces.Count - 1
                Try
                    Select Case NetworkInterface.GetAllNetworkInterfaces(i).OperationalStatus
                        Case OperationalStatus.Up
                            ' The interface type's name is compared with ETHERNET ignoring case,
                            ' so only the Ethernet member matches; other members such as
                            ' Wireless80211 or GigabitEthernet do not.
                            If String.Compare(NetworkInterface.GetAllNetworkInterfaces(i).NetworkInterfaceType.ToString, "ETHERNET", True) = 0 Then
                                sData = NetworkInterface.GetAllNetworkInterfaces(i).GetPhysicalAddress.ToString
                                If Not String.IsNullOrEmpty(sData) Then
                                    ' The first valid mac address
                                    _MACAddress_Get = sData
                                    i = NetworkInterface.GetAllNetworkInterfaces.Count
                                End If
                                ' Clear
                                sData = Nothing
                                Exit For
                            End If
                    End Select
                Catch ex As Exception

                End Try

            Next i

            ' Clear
            sData = Nothing
        End Function

        ''' <summary>
        ''' NewGuid formatted with N gives 32 hex digits without hyphens or braces, upper-cased
        ''' here; a failure returns an empty string.
        ''' </summary>
        Public Function _Guid_Get() As String
            Try
                _Guid_Get = System.Guid.NewGuid.ToString("N").ToUpper
            Catch ex As Exception
                _Guid_Get = ""
            End Try
        End Function

        ''' <summary>
        ''' True when more than one process has this name, which counts the caller's own process
        ''' when it runs under that name; a single match, including the caller alone, gives False.
        ''' </summary>
        Public Function _Process_AlreadyInMemory(ByVal ProcessName As String) As Boolean
            Dim bData As Boolean = False

            If _Process_CountInMemory(ProcessName) > 1 Then
                bData = True
            End If
            Return bData
        End Function

        ''' <summary>
        ''' Counts running processes with this name; GetProcessesByName expects the name without the
        ''' .exe extension. An empty name or an error returns 0.
        ''' </summary>
        Public Function _Process_CountInMemory(ByVal ProcessName As String) As Integer
            Dim iData As Integer = 0

            If Not String.IsNullOrEmpty(ProcessName) Then
                Try
                    Dim ListProc() As System.Diagnostics.Process = Process.GetProcessesByName(ProcessName)
                    If ListProc IsNot Nothing Then
                        iData = ListProc.Length
                        ListProc = Nothing
                    End If

                    ' Clear
                    ListProc = Nothing
                Catch ex As Exception

                End Try
            End If
            Return iData
        End Function

#End Region

#Region "Varie(sendmessagebystring)"
        ''' <summary>
        ''' One property of one WMI instance, with its value already turned into text by _Wmi_Get; a
        ''' null value is stored as an empty string.
        ''' </summary>
        Public Structure S_WmiInfo
            Dim Name As String
            Dim Value As String
        End Structure

        ''' <summary>
        ''' Values run from 0 to 341 without gaps, so _Enum_GetMin and _Enum_GetMax on this type
        ''' give 0 and 341. Each member needs a Case in _Wmi_GetStr to produce a class name.
        ''' </summary>
        Public Enum EnumWmi
            _1394Controller = 0
            _1394ControllerDevice = 1
            Account = 2
            AccountSID = 3
            ACE = 4
            ActionCheck = 5
            AllocatedResource = 6
            ApplicationCommandLine = 7
            ApplicationService = 8
            AssociatedBattery = 9
            AssociatedProcessorMemory = 10
            BaseBoard = 11
            BaseService = 12
            Battery = 13
            Binary = 14
            BindImageAction = 15
            BIOS = 16
            BootConfiguration = 17
            Bus = 18
            CacheMemory = 19
            CDROMDrive = 20
            CheckCheck = 21
            CIMLogicalDeviceCIMDataFile = 22
            ClassicCOMApplicationClasses = 23
            ClassicCOMClass = 24
            ClassicCOMClassSetting = 25
            ClassicCOMClassSettings = 26
            ClassInfoAction = 27
            ClientApplicationSetting = 28
            CodecFile = 29
            COMApplication = 30
            COMApplicationClasses = 31
            COMApplicationSettings = 32
            COMClass = 33
            ComClassAutoEmulator = 34
            ComClassEmulator = 35
            CommandLineAccess = 36
            ComponentCategory = 37
            ComputerSystem = 38
            ComputerSystemProcessor = 39
            ComputerSystemProduct = 40
            COMSetting = 41
            Condition = 42
            CreateFolderAction = 43
            CurrentProbe = 44
            DCOMApplication = 45
            DCOMApplicationAccessAllowedSetting = 46
            DCOMApplicationLaunchAllowedSetting = 47
            DCOMApplicationSetting = 48
            DependentService = 49
            Desktop = 50
            DesktopMonitor = 51
            DeviceBus = 52
            DeviceMemoryAddress = 53
            DeviceSettings = 54
            Directory = 55
            DirectorySpecification = 56
            DiskDrive = 57
            DiskDriveToDiskPartition = 58
            DiskPartition = 59
            DisplayConfiguration = 60
            DisplayControllerConfiguration = 61
            DMAChannel = 62
            DriverVXD = 63
            DuplicateFileAction = 64
            Environment = 65
            EnvironmentSpecification = 66
            ExtensionInfoAction = 67
            Fan = 68
            FileSpecification = 69
            FloppyController = 70
            FloppyDrive = 71
            FontInfoAction = 72
            Group = 73
            GroupUser = 74
            HeatPipe = 75
            IDEController = 76
            IDEControllerDevice = 77
            ImplementedCategory = 78
            InfraredDevice = 79
            IniFileSpecification = 80
            InstalledSoftwareElement = 81
            IRQResource = 82
            Keyboard = 83
            LaunchCondition = 84
            LoadOrderGroup = 85
            LoadOrderGroupServiceDependencies = 86
            LoadOrderGroupServiceMembers = 87
            LogicalDisk = 88
            LogicalDiskRootDirectory = 89
            LogicalDiskToPartition = 90
            LogicalFileAccess = 91
            LogicalFileAuditing = 92
            LogicalFileGroup = 93
            LogicalFileOwner = 94
            LogicalFileSecuritySetting = 95
            LogicalMemoryConfiguration = 96
            LogicalProgramGroup = 97
            LogicalProgramGroupDirectory = 98
            LogicalProgramGroupItem = 99
            LogicalProgramGroupItemDataFile = 100
            LogicalShareAccess = 101
            LogicalShareAuditing = 102
            LogicalShareSecuritySetting = 103
            ManagedSystemElementResource = 104
            MemoryArray = 105
            MemoryArrayLocation = 106
            MemoryDevice = 107
            MemoryDeviceArray = 108
            MemoryDeviceLocation = 109
            MethodParameterClass = 110
            MIMEInfoAction = 111
            MotherboardDevice = 112
            MoveFileAction = 113
            MSIResource = 114
            NetworkAdapter = 115
            NetworkAdapterConfiguration = 116
            NetworkAdapterSetting = 117
            NetworkClient = 118
            NetworkConnection = 119
            NetworkLoginProfile = 120
            NetworkProtocol = 121
            NTEventlogFile = 122
            NTLogEvent = 123
            NTLogEventComputer = 124
            NTLogEventLog = 125
            NTLogEventUser = 126
            ODBCAttribute = 127
            ODBCDataSourceAttribute = 128
            ODBCDataSourceSpecification = 129
            ODBCDriverAttribute = 130
            ODBCDriverSoftwareElement = 131
            ODBCDriverSpecification = 132
            ODBCSourceAttribute = 133
            ODBCTranslatorSpecification = 134
            OnBoardDevice = 135
            OperatingSystem = 136
            OperatingSystemQFE = 137
            OSRecoveryConfiguration = 138
            PageFile = 139
            PageFileElementSetting = 140
            PageFileSetting = 141
            PageFileUsage = 142
            ParallelPort = 143
            Patch = 144
            PatchFile = 145
            PatchPackage = 146
            PCMCIAController = 147
            Perf = 148
            PerfRawData = 149
            PerfRawData_ASP_ActiveServerPages = 150
            PerfRawData_ASPNET_114322_ASPNETAppsv114322 = 151
            PerfRawData_ASPNET_114322_ASPNETv114322 = 152
            PerfRawData_ASPNET_ASPNET = 153
            PerfRawData_ASPNET_ASPNETApplications = 154
            PerfRawData_IAS_IASAccountingClients = 155
            PerfRawData_IAS_IASAccountingServer = 156
            PerfRawData_IAS_IASAuthenticationClients = 157
            PerfRawData_IAS_IASAuthenticationServer = 158
            PerfRawData_InetInfo_InternetInformationServicesGlobal = 159
            PerfRawData_MSDTC_DistributedTransactionCoordinator = 160
            PerfRawData_MSFTPSVC_FTPService = 161
            PerfRawData_MSSQLSERVER_SQLServerAccessMethods = 162
            PerfRawData_MSSQLSERVER_SQLServerBackupDevice = 163
            PerfRawData_MSSQLSERVER_SQLServerBufferManager = 164
            PerfRawData_MSSQLSERVER_SQLServerBufferPartition = 165
            PerfRawData_MSSQLSERVER_SQLServerCacheManager = 166
            PerfRawData_MSSQLSERVER_SQLServerDatabases = 167
            PerfRawData_MSSQLSERVER_SQLServerGeneralStatistics = 168
            PerfRawData_MSSQLSERVER_SQLServerLatches = 169
            PerfRawData_MSSQLSERVER_SQLServerLocks = 170
            PerfRawData_MSSQLSERVER_SQLServerMemoryManager = 171
            PerfRawData_MSSQLSERVER_SQLServerReplicationAgents = 172
            PerfRawData_MSSQLSERVER_SQLServerReplicationDist = 173
            PerfRawData_MSSQLSERVER_SQLServerReplicationLogreader = 174
            PerfRawData_MSSQLSERVER_SQLServerReplicationMerge = 175
            PerfRawData_MSSQLSERVER_SQLServerReplicationSnapshot = 176
            PerfRawData_MSSQLSERVER_SQLServerSQLStatistics = 177
            PerfRawData_MSSQLSERVER_SQLServerUserSettable = 178
            PerfRawData_NETFramework_NETCLRExceptions = 179
            PerfRawData_NETFramework_NETCLRInterop = 180
            PerfRawData_NETFramework_NETCLRJit = 181
            PerfRawData_NETFramework_NETCLRLoading = 182
            PerfRawData_NETFramework_NETCLRLocksAndThreads = 183
            PerfRawData_NETFramework_NETCLRMemory = 184
            PerfRawData_NETFramework_NETCLRRemoting = 185
            PerfRawData_NETFramework_NETCLRSecurity = 186
            PerfRawData_Outlook_Outlook = 187
            PerfRawData_PerfDisk_PhysicalDisk = 188
            PerfRawData_PerfNet_Browser = 189
            PerfRawData_PerfNet_Redirector = 190
            PerfRawData_PerfNet_Server = 191
            PerfRawData_PerfNet_ServerWorkQueues = 192
            PerfRawData_PerfOS_Cache = 193
            PerfRawData_PerfOS_Memory = 194
            PerfRawData_PerfOS_Objects = 195
            PerfRawData_PerfOS_PagingFile = 196
            PerfRawData_PerfOS_Processor = 197
            PerfRawData_PerfOS_System = 198
            PerfRawData_PerfProc_FullImage_Costly = 199
            PerfRawData_PerfProc_Image_Costly = 200
            PerfRawData_PerfProc_JobObject = 201
            PerfRawData_PerfProc_JobObjectDetails = 202
            PerfRawData_PerfProc_Process = 203
            PerfRawData_PerfProc_ProcessAddressSpace_Costly = 204
            PerfRawData_PerfProc_Thread = 205
            PerfRawData_PerfProc_ThreadDetails_Costly = 206
            PerfRawData_RemoteAccess_RASPort = 207
            PerfRawData_RemoteAccess_RASTotal = 208
            PerfRawData_RSVP_ACSPerRSVPService = 209
            PerfRawData_Spooler_PrintQueue = 210
            PerfRawData_TapiSrv_Telephony = 211
            PerfRawData_Tcpip_ICMP = 212
            PerfRawData_Tcpip_IP = 213
            PerfRawData_Tcpip_NBTConnection = 214
            PerfRawData_Tcpip_NetworkInterface = 215
            PerfRawData_Tcpip_TCP = 216
            PerfRawData_Tcpip_UDP = 217
            PerfRawData_W3SVC_WebService = 218
            PhysicalMemory = 219
            PhysicalMemoryArray = 220
            PhysicalMemoryLocation = 221
            PNPAllocatedResource = 222
            PnPDevice = 223
            PnPEntity = 224
            PointingDevice = 225
            PortableBattery = 226
            PortConnector = 227
            PortResource = 228
            POTSModem = 229
            POTSModemToSerialPort = 230
            PowerManagementEvent = 231
            Printer = 232
            PrinterConfiguration = 233
            PrinterController = 234
            PrinterDriverDll = 235
            PrinterSetting = 236
            PrinterShare = 237
            PrintJob = 238
            PrivilegesStatus = 239
            Process = 240
            Processor = 241
            ProcessStartup = 242
            Product = 243
            ProductCheck = 244
            ProductResource = 245
            ProductSoftwareFeatures = 246
            ProgIDSpecification = 247
            ProgramGroup = 248
            ProgramGroupContents = 249
            ProgramGroupOrItem = 250
            ''' <summary>
            ''' Bracketed because Property is a VB keyword; it maps to Win32_Property.
            ''' </summary>
            [Property] = 251
            ProtocolBinding = 252
            PublishComponentAction = 253
            QuickFixEngineering = 254
            Refrigeration = 255
            Registry = 256
            RegistryAction = 257
            RemoveFileAction = 258
            RemoveIniAction = 259
            ReserveCost = 260
            ScheduledJob = 261
            SCSIController = 262
            SCSIControllerDevice = 263
            SecurityDescriptor = 264
            SecuritySetting = 265
            SecuritySettingAccess = 266
            SecuritySettingAuditing = 267
            SecuritySettingGroup = 268
            SecuritySettingOfLogicalFile = 269
            SecuritySettingOfLogicalShare = 270
            SecuritySettingOfObject = 271
            SecuritySettingOwner = 272
            SelfRegModuleAction = 273
            SerialPort = 274
            SerialPortConfiguration = 275
            SerialPortSetting = 276
            Service = 277
            ServiceControl = 278
            ServiceSpecification = 279
            ServiceSpecificationService = 280
            SettingCheck = 281
            Share = 282
            ShareToDirectory = 283
            ShortcutAction = 284
            ShortcutFile = 285
            ShortcutSAP = 286
            SID = 287
            SMBIOSMemory = 288
            SoftwareElement = 289
            SoftwareElementAction = 290
            SoftwareElementCheck = 291
            SoftwareElementCondition = 292
            SoftwareElementResource = 293
            SoftwareFeature = 294
            SoftwareFeatureAction = 295
            SoftwareFeatureCheck = 296
            SoftwareFeatureParent = 297
            SoftwareFeatureSoftwareElements = 298
            SoundDevice = 299
            StartupCommand = 300
            SubDirectory = 301
            SystemAccount = 302
            SystemBIOS = 303
            SystemBootConfiguration = 304
            SystemDesktop = 305
            SystemDevices = 306
            SystemDriver = 307
            SystemDriverPNPEntity = 308
            SystemEnclosure = 309
            SystemLoadOrderGroups = 310
            SystemLogicalMemoryConfiguration = 311
            SystemMemoryResource = 312
            SystemNetworkConnections = 313
            SystemOperatingSystem = 314
            SystemPartitions = 315
            SystemProcesses = 316
            SystemProgramGroups = 317
            SystemResources = 318
            SystemServices = 319
            SystemSetting = 320
            SystemSlot = 321
            SystemSystemDriver = 322
            SystemTimeZone = 323
            SystemUsers = 324
            TapeDrive = 325
            TemperatureProbe = 326
            Thread = 327
            TimeZone = 328
            Trustee = 329
            TypeLibraryAction = 330
            UninterruptiblePowerSupply = 331
            USBController = 332
            USBControllerDevice = 333
            UserAccount = 334
            UserDesktop = 335
            VideoConfiguration = 336
            VideoController = 337
            VideoSettings = 338
            VoltageProbe = 339
            WMIElementSetting = 340
            WMISetting = 341
        End Enum


#End Region

#Region "Process"
        ''' <summary>
        ''' ANSI SendMessageA declarations for IntPtr and UIntPtr handles, with an integer lParam or
        ''' a StringBuilder marshalled as a character buffer that the target window fills. They wait
        ''' for the target window with no time limit.
        ''' </summary>
        Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As UIntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As System.Text.StringBuilder) As Integer
        Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As UIntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As System.Text.StringBuilder) As Integer
        Const WM_GETTEXT As Integer = &HD           ' gets text
        Const WM_GETTEXTLENGTH As Integer = &HE     ' gets text length
        Const WM_SETTEXT As Integer = &HC           ' sets text
        Const LB_GETCOUNT As Integer = &H18B        ' get the number of listbox items [listbox control]
        Const LB_GETTEXTLEN As Integer = &H18A      ' gets length of text from listbox [listbox control]
        Const LB_GETTEXT As Integer = &H189         ' gets text [listbox control]
        Const LB_ERR As Integer = (-1)             ' LB_ERR, listbox error
        ''' <summary>
        ''' Returns one running process with the given name, whichever GetProcessesByName lists
        ''' first, or Nothing when none matches or the lookup fails. An empty name falls back to
        ''' Application.ProductName, which finds this program only when its process name equals its
        ''' product name.
        ''' </summary>
        Public Function _Process_GetInformation(ByVal ProcessName As String) As System.Diagnostics.Process
            Dim ListProc() As System.Diagnostics.Process = New Process() {}

            _Process_GetInformation = Nothing

            ' Get the name
            If String.IsNullOrEmpty(ProcessName) Then
                ProcessName = Application.ProductName
            End If

            Try
                ' Is a process?
                ListProc = Process.GetProcessesByName(ProcessName)
                If ListProc IsNot Nothing Then
                    If ListProc.Length > 0 Then
                        _Process_GetInformation = ListProc(0)
                    End If
                End If
            Catch ex As Exception

            End Try

            ' Close resource
            If ListProc IsNot Nothing Then
                ListProc = Nothing
                ListProc = Nothing
            End If
        End Function

        ''' <summary>
        ''' Fills vList with every process of the given name and returns True when at least one
        ''' exists. vList is reset to a zero-length array first, so the caller receives an empty
        ''' array, not Nothing, when nothing is found or the lookup fails. Clone copies the array
        ''' but not the Process objects, which the caller now shares.
        ''' </summary>
        Public Function _Process_GetInformation(ByVal ProcessName As String, ByRef vList() As System.Diagnostics.Process) As Boolean
            Dim ListProc() As System.Diagnostics.Process = New Process() {}

            vList = Nothing
            ' Resize
            ReDim vList(-1)

            _Process_GetInformation = False

            ' Get the name
            If String.IsNullOrEmpty(ProcessName) Then
                ProcessName = Application.ProductName
            End If

            Try
                ' Is a process?
                ListProc = Process.GetProcessesByName(ProcessName)
                ' Return
                If ListProc IsNot Nothing Then
                    If ListProc.Length > 0 Then
                        vList = DirectCast(ListProc.Clone, Process())
                        _Process_GetInformation = True
                    End If

                End If
            Catch ex As Exception

            End Try

            ' Close resource
            If ListProc IsNot Nothing Then
                ListProc = Nothing
                ListProc = Nothing
            End If
        End Function

        ''' <summary>
        ''' Marked Flags so values can be combined, for example SMTO_BLOCK Or SMTO_ABORTIFHUNG is 3;
        ''' only SMTO_NORMAL is used in this module.
        ''' </summary>
        <Flags()> _
        Public Enum SendMessageTimeoutFlags
            SMTO_NORMAL = 0
            SMTO_BLOCK = 1
            SMTO_ABORTIFHUNG = 2
            SMTO_NOTIMEOUTIFNOTHUNG = 8
        End Enum

        ''' <summary>
        ''' SendMessageTimeout returns nonzero when the target window handled the message within the
        ''' timeout and zero when it failed or timed out; the message's own result comes back
        ''' through the ByRef result parameter.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="SendMessageTimeout", SetLastError:=True)> _
        Private Function SendMessageTimeout(ByVal windowHandle As IntPtr, ByVal Msg As Int32, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByVal flags As SendMessageTimeoutFlags, ByVal timeout As Int32, ByRef result As IntPtr) As IntPtr
        End Function
        <DllImport("user32.dll", EntryPoint:="SendMessageTimeout", SetLastError:=True)> _
        Private Function SendMessageTimeout(ByVal windowHandle As UIntPtr, ByVal Msg As Int32, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByVal flags As SendMessageTimeoutFlags, ByVal timeout As Int32, ByRef result As IntPtr) As IntPtr
        End Function

        ''' <summary>
        ''' StringBuilder overloads let WM_GETTEXT fill a buffer and WM_SETTEXT pass text under a
        ''' time limit.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="SendMessageTimeout", SetLastError:=True)> _
        Private Function SendMessageTimeout(ByVal windowHandle As IntPtr, ByVal Msg As Int32, ByVal wParam As Int32, ByVal lParam As System.Text.StringBuilder, ByVal flags As SendMessageTimeoutFlags, ByVal timeout As Int32, ByRef result As IntPtr) As IntPtr
        End Function
        <DllImport("user32.dll", EntryPoint:="SendMessageTimeout", SetLastError:=True)> _
        Private Function SendMessageTimeout(ByVal windowHandle As UIntPtr, ByVal Msg As Int32, ByVal wParam As Int32, ByVal lParam As System.Text.StringBuilder, ByVal flags As SendMessageTimeoutFlags, ByVal timeout As Int32, ByRef result As IntPtr) As IntPtr
        End Function

        ''' <summary>
        ''' Reads the text of another window in two messages: WM_GETTEXTLENGTH for the length, then
        ''' WM_GETTEXT into a buffer of length + 1 so the terminating null fits. With TimeOut above
        ''' zero each message goes through SendMessageTimeout, so a hung target delays the caller by
        ''' at most that many milliseconds per message; with 0, plain SendMessage waits as long as
        ''' the target takes. A zero length, a timeout or any error returns an empty string.
        ''' Example: a caption of 5 characters gets a buffer of capacity 6.
        ''' </summary>
        Public Function _SendMessage_TextGet(ByVal Handle As IntPtr, Optional ByVal TimeOut As Integer = 0) As String
            Dim strText As New System.Text.StringBuilder
            Dim length As Integer
            Dim Result As Integer

            Try
                If TimeOut > 0 Then
                    ' Through SendMessageTimeout the length arrives in the ByRef result, while the
                    ' function value only reports whether the call completed; a zero or negative
                    ' value means it did not, so the length is forced to 0 and no text is
                    ' requested.
                    Result = SendMessageTimeout(Handle, WM_GETTEXTLENGTH, 0, 0, SendMessageTimeoutFlags.SMTO_NORMAL, TimeOut, length)
                    If Result <= 0 Then
                        length = 0
                    End If
                Else
                    length = SendMessage(Handle, WM_GETTEXTLENGTH, 0, 0)
                End If

                ' what if length is 0? or a negative number?
                If length > 0 Then
                    ' make the stringbuilder have a capacity of the length
                    strText = New System.Text.StringBuilder(length + 1)
                    If TimeOut > 0 Then
                        Result = SendMessageTimeout(Handle, WM_GETTEXT, strText.Capacity, strText, SendMessageTimeoutFlags.SMTO_NORMAL, TimeOut, length)
                    Else
                        ' Capacity is passed as the largest number of characters the window may
                        ' copy, terminator included.
                        SendMessage(Handle, WM_GETTEXT, strText.Capacity, strText)
                    End If
                End If
            Catch ex As Exception

            End Try

            _SendMessage_TextGet = strText.ToString
            strText.Clear()
            strText = Nothing
        End Function

        ''' <summary>
        ''' Same as the IntPtr overload, for a UIntPtr handle.
        ''' </summary>
        Public Function _SendMessage_TextGet(ByVal Handle As UIntPtr, Optional ByVal TimeOut As Integer = 0) As String
            Dim strText As New System.Text.StringBuilder
            Dim length As Integer
            Dim Result As Integer

            Try
                If TimeOut > 0 Then
                    Result = SendMessageTimeout(Handle, WM_GETTEXTLENGTH, 0, 0, SendMessageTimeoutFlags.SMTO_NORMAL, TimeOut, length)
                    If Result <= 0 Then
                        length = 0
                    End If
                Else
                    length = SendMessage(Handle, WM_GETTEXTLENGTH, 0, 0)
                End If

                ' what if length is 0? or a negative number?
                If length > 0 Then
                    ' make the stringbuilder have a capacity of the length
                    strText = New System.Text.StringBuilder(length + 1)
                    If TimeOut > 0 Then
                        Result = SendMessageTimeout(Handle, WM_GETTEXT, strText.Capacity, strText, SendMessageTimeoutFlags.SMTO_NORMAL, TimeOut, length)
                    Else
                        SendMessage(Handle, WM_GETTEXT, strText.Capacity, strText)
                    End If
                End If
            Catch ex As Exception

            End Try

            _SendMessage_TextGet = strText.ToString
            strText.Clear()
            strText = Nothing
        End Function

        ''' <summary>
        ''' String lParam overloads: the String is marshalled as a null-terminated ANSI string for
        ''' WM_SETTEXT.
        ''' </summary>
        Private Declare Function SendMessageByString Lib "user32.dll" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer
        Private Declare Function SendMessageByString Lib "user32.dll" Alias "SendMessageA" (ByVal hwnd As UIntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer

        ''' <summary>
        ''' Sets another window's text with WM_SETTEXT and returns True when the call reports
        ''' success. Without a timeout the result is the window's answer to WM_SETTEXT; with TimeOut
        ''' above zero it is SendMessageTimeout's own return, which shows that the message completed
        ''' in time, not what the window answered. An exception gives False.
        ''' </summary>
        Public Function _SendMessage_TextSet(ByVal Handle As IntPtr, ByVal Value As String, Optional ByVal TimeOut As Integer = 0) As Boolean
            Dim vRetVal As Int64 = 0
            Dim vResult As Int64
            Dim strText As New System.Text.StringBuilder

            Try
                If TimeOut > 0 Then
                    strText.Append(Value)
                    vRetVal = SendMessageTimeout(Handle, WM_SETTEXT, 0, strText, SendMessageTimeoutFlags.SMTO_NORMAL, TimeOut, vResult)
                Else
                    ' Send
                    vRetVal = SendMessageByString(Handle, WM_SETTEXT, 0, Value)
                End If
            Catch ex As Exception
                vRetVal = 0
            End Try
            Return (vRetVal <> 0)
        End Function

        ''' <summary>
        ''' Same as the IntPtr overload, for a UIntPtr handle.
        ''' </summary>
        Public Function _SendMessage_TextSet(ByVal Handle As UIntPtr, ByVal Value As String, Optional ByVal TimeOut As Integer = 0) As Boolean
            Dim vRetVal As Int64 = 0
            Dim vResult As Int64
            Dim strText As New System.Text.StringBuilder

            Try
                If TimeOut > 0 Then
                    strText.Append(Value)
                    vRetVal = SendMessageTimeout(Handle, WM_SETTEXT, 0, strText, SendMessageTimeoutFlags.SMTO_NORMAL, TimeOut, vResult)
                Else
                    ' Send
                    vRetVal = SendMessageByString(Handle, WM_SETTEXT, 0, Value)
                End If
            Catch ex As Exception
                vRetVal = 0
            End Try
            Return (vRetVal <> 0)
        End Function

        ''' <summary>
        ''' Reads every item of a standard list box in another window: LB_GETCOUNT for the count,
        ''' then for each index LB_GETTEXTLEN for its length and LB_GETTEXT into a buffer one
        ''' character larger. A count of 0, LB_ERR or an exception before the loop gives an empty
        ''' array; items read before a later exception are still returned. No timeout is used, so a
        ''' hung target blocks the caller. Example: items a, bb and ccc get buffers of capacity 2, 3
        ''' and 4.
        ''' </summary>
        Public Function _SendMessage_ListBoxGet(ByVal Handle As IntPtr) As String()
            Dim npCount As Long
            Dim npText As System.Text.StringBuilder = Nothing 'Buffer for the text of a line
            Dim npRet As Integer 'returns a value
            ' this function reads all the items of a listbox
            Dim i As Integer, LengthList As Long
            Dim ListBoxTextList As New List(Of String)

            Try
                'Send a message to ask for the number of items in the listbox
                npCount = SendMessage(Handle, LB_GETCOUNT, 0, 0)
                ' Both a failed count and an empty list skip the loop.
                If (npCount <> LB_ERR) AndAlso (npCount <> 0) Then
                    For i = 0 To npCount - 1 'loop through and grab each value
                        LengthList = SendMessage(Handle, LB_GETTEXTLEN, i, 0)
                        npText = New System.Text.StringBuilder(CInt(LengthList) + 1) 'Copy the length of a line
                        npRet = SendMessage(Handle, LB_GETTEXT, i, npText)
                        ListBoxTextList.Add(npText.ToString)
                        npText.Clear()
                        npText = Nothing
                    Next
                End If
            Catch ex As Exception

            End Try

            ' Return
            _SendMessage_ListBoxGet = ListBoxTextList.ToArray
            ListBoxTextList.Clear()
            ListBoxTextList = Nothing
        End Function

        ''' <summary>
        ''' PostMessageA declarations: the message is queued for the target window's thread and the
        ''' call returns at once, True when it was queued.
        ''' </summary>
        Private Declare Function PostMessage Lib "user32.dll" Alias "PostMessageA" (ByVal hWnd As IntPtr, ByVal Msg As UInt32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
        Private Declare Function PostMessageByString Lib "user32.dll" Alias "PostMessageA" (ByVal hWnd As IntPtr, ByVal Msg As UInt32, ByVal wParam As IntPtr, ByVal lParam As System.Text.StringBuilder) As Boolean

        ''' <summary>
        ''' Posts WM_SETTEXT with Value in a StringBuilder and returns without waiting. True means
        ''' only that the message was queued, not that the window's text changed; an exception gives
        ''' False.
        ''' </summary>
        Public Function _PostMessage_TextSet(ByVal Handle As IntPtr, ByVal Value As String) As Boolean
            Dim bOk As Boolean
            Dim lParam As System.Text.StringBuilder = New System.Text.StringBuilder

            Try
                lParam.Append(Value)
                bOk = PostMessageByString(Handle, CType(WM_SETTEXT, UInt32), IntPtr.Zero, lParam)
            Catch ex As Exception
                bOk = False
            End Try
            _PostMessage_TextSet = bOk
            ' Clear
            lParam.Clear()
            lParam = Nothing
        End Function

#End Region

#Region "Enum"
        ''' <summary>
        ''' Returns the smallest underlying value of an enum type as Long, found by scanning
        ''' Enum.GetValues. An enum with no members, or a type that is not an enum, for which
        ''' GetValues throws, gives 0. Example: EnumWmi gives 0; an enum with members 5 and 9 gives
        ''' 5.
        ''' </summary>
        Public Function _Enum_GetMin(ByVal EnumType As Type) As Long
            Dim vMinimum As Long = 0
            Dim vCurrent As Object = Nothing
            Dim vFirst As Boolean = True

            Try
                For Each vCurrent In [Enum].GetValues(EnumType)
                    ' The first value seeds the minimum so that an enum whose values are all above
                    ' 0 is not reported as 0 from the initial value.
                    If (vFirst = True) Then
                        vFirst = False
                        vMinimum = CLng(vCurrent)
                    Else
                        If (CLng(vCurrent) < vMinimum) Then
                            vMinimum = CLng(vCurrent)
                        End If
                    End If
                Next
            Catch ex As Exception

            End Try

            ' Return
            _Enum_GetMin = vMinimum
            'Clear
            vCurrent = Nothing
        End Function

        ''' <summary>
        ''' Largest underlying value as Long, scanned the same way; EnumWmi gives 341, and an enum
        ''' with members -4 and -2 gives -2 rather than the initial 0.
        ''' </summary>
        Public Function _Enum_GetMax(ByVal EnumType As Type) As Long
            Dim vMaximum As Long = 0
            Dim vCurrent As Object = Nothing
            Dim vFirst As Boolean = True

            Try
                For Each vCurrent In [Enum].GetValues(EnumType)
                    If (vFirst = True) Then
                        vFirst = False
                        vMaximum = CLng(vCurrent)
                    Else
                        If (CLng(vCurrent) > vMaximum) Then
                            vMaximum = CLng(vCurrent)
                        End If
                    End If
                Next
            Catch ex As Exception

            End Try

            ' Return
            _Enum_GetMax = vMaximum
            'Clear
            vCurrent = Nothing
        End Function
#End Region

#Region "Cpu"
        ''' <summary>
        ''' Reports the bitness of the running process, not of Windows: IntPtr.Size is 8 only in a
        ''' 64-bit process, so a 32-bit process on 64-bit Windows gets 32.
        ''' </summary>
        Public Function _Cpu_32Or64Bit() As Integer
            If IntPtr.Size = 8 Then
                _Cpu_32Or64Bit = 64
            Else
                _Cpu_32Or64Bit = 32
            End If
        End Function
#End Region

#Region "CMemoryFile (Writer, Reader)"
        ''' <summary>
        ''' Creates or opens a named memory-mapped file and writes framed data into it. It keeps a
        ''' byte array as long as the view; each write lays the new frame into that array according
        ''' to the mode and then copies the whole array into the view from offset 0. Calls go New,
        ''' _Open, any number of _Write, then _Close or Dispose. In Parse mode the array is a ring
        ''' whose write position persists across writes, so each write continues where the previous
        ''' one ended.
        ''' </summary>
        Public Class CMemoryFile_Writer
            Implements IDisposable
            ''' <summary>
            ''' Guards Dispose so a second call does nothing.
            ''' </summary>
            Private disposed As Boolean = False

#Region "Variabili"
            Private Structure S_Private
                Dim MemoryName As String
                ''' <summary>
                ''' Capacity of the map and of vBytes in bytes; 16384 when a non-positive size is
                ''' given, plus 6 header bytes in Bytes mode.
                ''' </summary>
                Dim Size As Long
                Dim bFile As Boolean
                Dim bAccessor As Boolean
                Dim File As System.IO.MemoryMappedFiles.MemoryMappedFile
                Dim Accessor As System.IO.MemoryMappedFiles.MemoryMappedViewAccessor
                ''' <summary>
                ''' Local image of the whole view; every framed write builds its result here before
                ''' copying the entire array to the map.
                ''' </summary>
                Dim vBytes() As Byte
                ''' <summary>
                ''' Parse mode only: ring offset where the next record begins, which is where the
                ''' previous record's zero terminator sits.
                ''' </summary>
                Dim ByteStartFromIndex As Long
                ''' <summary>
                ''' Bytes in each big-endian length field of Parse mode: half the hex digits of
                ''' Size, rounded up. Example: Size 16384 is hex 4000, four digits, so 2; Size 300
                ''' is 12C, three digits, so (1 + 3) / 2 = 2.
                ''' </summary>
                Dim PrefixLength As Integer
                Dim Mode As CMemoryFile_Writer.EnumMode
                ''' <summary>
                ''' Bytes mode record number written at offset 0; it changes on every write so a
                ''' reader can see a new write even when the payload repeats.
                ''' </summary>
                Dim SemaphoreIndex As Byte
            End Structure
            Private stPrivate As S_Private

            ''' <summary>
            ''' The reader understands only Parse and Bytes; Direct data carries no length and is
            ''' read back here only as the whole padded buffer.
            ''' </summary>
            Public Enum EnumMode
                ' Gestisce inizio lettura con numero casuato
                Parse = 0
                ' Scrive dei varyte array con formattato "[index][prefix][size][data]". Teoricamente la scrittura di byte array dovrebbe essere più corretta rispetto alla Direct
                ' ma -teoricamente- se l'allocazione delle risorse conx Accessor è sicura, la modalità Direct è effettivamente più veloce e fornisce un risultato migliore
                ' senza tutto l'overhead della modalità byte array.
                Bytes = 1
                ' Scrive direttamente nella classe Accessor. Modalità più veloce se il trasferimento non avviene da dll a processo esterno.
                Direct = 2
            End Enum
#End Region

#Region "IDisposable"
            ''' <summary>
            ''' Closes the view and the map and drops the buffer; a second call is harmless because
            ''' of the disposed flag.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

            ''' <summary>
            ''' The managed branch is empty, so disposing and non-disposing calls do the same
            ''' clean-up.
            ''' </summary>
            Private Sub Dispose(ByVal disposing As Boolean)
                If Not Me.disposed Then
                    If disposing Then
                    End If
                    Local_Finalize()
                    Me.disposed = True
                End If
            End Sub
#End Region

#Region "New e Destroy"
            ''' <param name="Size">The default size of buffer is 16384. If replace, min 256 byte</param>
            Public Sub New(ByVal Mode As CMemoryFile_Writer.EnumMode, ByVal Size As Long)
                Dim sData As String

                ' Mode and size fix the layout for the life of the instance; the reader must be
                ' created with the same Size so both compute the same PrefixLength and view
                ' length.
                stPrivate.Mode = Mode
                stPrivate.Size = Size
                If stPrivate.Size <= 0 Then
                    stPrivate.Size = 16384
                End If

                ' Dichiara buffer
                Select Case Mode
                    Case CMemoryFile_Writer.EnumMode.Parse
                        stPrivate.ByteStartFromIndex = 0
                        sData = stPrivate.Size.ToString("X")

                        ' The hex digit count plus its remainder modulo 2 is always even, so the
                        ' division is exact.
                        stPrivate.PrefixLength = ((sData.Length Mod 2) + sData.Length) / 2
                    Case CMemoryFile_Writer.EnumMode.Bytes
                        ' Six header bytes: the record number, the count of size bytes, and the
                        ' four bytes of the Int32 payload length.
                        stPrivate.Size += 6
                End Select
                ' vBytes spans the whole map; _Open creates the map and the view with exactly this
                ' many bytes.
                ReDim stPrivate.vBytes(stPrivate.Size - 1)
                sData = Nothing
            End Sub

            ''' <summary>
            ''' Closes view and map first, then drops the buffer.
            ''' </summary>
            Private Sub Local_Finalize()
                Me._Close()
                Try
                    stPrivate.vBytes = Nothing
                Catch ex As Exception

                End Try
            End Sub
#End Region

#Region "Funzioni pubbliche"
            ''' <summary>
            ''' Text is stored as UTF-8; an empty or Nothing string becomes a zero-length array,
            ''' which the byte overload accepts as success without touching the map.
            ''' </summary>
            Public Function _Write(ByVal Value As String) As Boolean
                Dim vArray() As Byte = New Byte() {}

                If Not String.IsNullOrEmpty(Value) Then
                    vArray = Text.Encoding.UTF8.GetBytes(Value)
                End If
                _Write = _Write(vArray)

                ' Clear
                vArray = Nothing
            End Function

            ''' <summary>
            ''' Creates the named map with Size bytes, or attaches to an existing one of that name,
            ''' then opens a view of vBytes' length. It returns True only when the view exists. If
            ''' the instance is already open, only the stored name changes; the map and view stay
            ''' those of the first name until _Close.
            ''' </summary>
            Public Function _Open(ByVal MemoryName As String) As Boolean
                stPrivate.MemoryName = MemoryName
                If Not stPrivate.bFile Then
                    ' Faccio una creazione o apertura del file
                    Try
                        stPrivate.File = System.IO.MemoryMappedFiles.MemoryMappedFile.CreateOrOpen(MemoryName, stPrivate.Size)
                        stPrivate.bFile = True
                    Catch ex As Exception

                    End Try
                End If
                If Not stPrivate.bAccessor AndAlso stPrivate.bFile Then
                    Try
                        stPrivate.Accessor = stPrivate.File.CreateViewAccessor(0, stPrivate.vBytes.Length)
                        stPrivate.bAccessor = True
                    Catch ex As Exception

                    End Try
                End If

                ' Return value of standard Open()
                Return stPrivate.bAccessor
            End Function

            ''' <summary>
            ''' Tests whether any process currently holds a map of this name by opening it and
            ''' releasing the handle at once; it does not look at this instance's own map.
            ''' </summary>
            Public Function _Exist(ByVal Name As String) As Boolean
                Dim Result As Boolean = False
                Dim Mmf As System.IO.MemoryMappedFiles.MemoryMappedFile

                Try
                    Mmf = System.IO.MemoryMappedFiles.MemoryMappedFile.OpenExisting(Name)
                    Result = True
                    Mmf.Dispose()
                Catch ex As Exception

                End Try

                _Exist = Result

                ' Clear
                Mmf = Nothing
            End Function

            Public Function _IsOpen() As Boolean
                Return stPrivate.bAccessor
            End Function

            ''' <summary>
            ''' Flags are cleared before disposal, so _IsOpen is False even if a Dispose throws, and
            ''' _Open can be called again afterwards. A named map lasts while any process still
            ''' holds a handle to it, so closing here does not remove it for an open reader.
            ''' </summary>
            Public Sub _Close()
                stPrivate.bAccessor = False
                stPrivate.bFile = False

                ' Dispose stream
                Try
                    If Not stPrivate.Accessor Is Nothing Then
                        stPrivate.Accessor.Dispose()
                    End If
                Catch ex As Exception

                End Try
                stPrivate.Accessor = Nothing

                ' Dispose stream
                Try
                    If Not stPrivate.File Is Nothing Then
                        stPrivate.File.Dispose()
                    End If
                Catch ex As Exception

                End Try
                stPrivate.File = Nothing
            End Sub

            ''' <summary>
            ''' Frames vArray per mode with _PrepareArray and, when that accepts it, writes the
            ''' whole buffer to the view from offset 0. Returns False when closed, when the payload
            ''' is too large for the mode, or on any exception such as a Nothing array; a
            ''' zero-length array returns True and writes nothing.
            ''' </summary>
            Public Function _Write(ByVal vArray() As Byte) As Boolean
                If _IsOpen() Then
                    Try
                        If vArray.Length > 0 Then
                            If _PrepareArray(vArray) Then
                                stPrivate.Accessor.WriteArray(Of Byte)(0, stPrivate.vBytes, 0, stPrivate.vBytes.Length)
                                Return True
                            End If
                        Else
                            Return True
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End Function

            ''' <summary>
            ''' Patches raw bytes at StartIndex with no framing, whatever the mode: the bytes that
            ''' fit are copied into the local buffer and the whole vArray is written to the view at
            ''' that offset. A zero-length array returns True and a closed instance returns False.
            ''' </summary>
            Public Function _Write(ByVal vArray() As Byte, ByVal StartIndex As Integer) As Boolean
                If _IsOpen() Then
                    Try
                        If vArray.Length > 0 Then
                            For i As Integer = 0 To vArray.Length - 1
                                If StartIndex + i >= stPrivate.vBytes.Count Then
                                    ' Exit, size of text is >
                                    Exit For
                                Else
                                    stPrivate.vBytes(StartIndex + i) = vArray(i)
                                End If
                            Next
                            ' Write array modified
                            stPrivate.Accessor.WriteArray(Of Byte)(StartIndex, vArray, 0, vArray.Length)

                            Return True
                        Else
                            Return True
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End Function

            ''' <summary>
            ''' Reads the whole view back and unframes it with this instance's mode: Bytes gives the
            ''' payload, Direct gives the full padded buffer, and Parse gives Nothing, as does a
            ''' closed instance or an error.
            ''' </summary>
            Public Function _Read() As Byte()
                Dim Result() As Byte = New Byte() {}

                _Read = Nothing
                If _IsOpen() Then
                    Try
                        ReDim Result(stPrivate.vBytes.Length - 1)
                        stPrivate.Accessor.ReadArray(Of Byte)(0, Result, 0, Result.Length)

                        _Read = _PrepareArrayRead(Result)
                    Catch ex As Exception

                    End Try
                End If

                ' Clear
                Result = Nothing
            End Function
#End Region

#Region "Funzioni di preparazione array"
            ''' <summary>
            ''' Bytes layout from the start of the buffer: the record number, the count of size
            ''' bytes, that many size bytes read as an Int32 with BitConverter, then the payload and
            ''' zero padding. Example: payload hi as the first write gives 01 04 02 00 00 00 68 69
            ''' then zeros on a little-endian machine; the count says 4, the Int32 says 2, six
            ''' header bytes are removed and the list is cut to 2 bytes.
            ''' </summary>
            Private Function _PrepareArrayRead(ByVal vArrayRead() As Byte) As Byte()
                Dim i, PrefixSize As Integer
                Dim PrefixData As Byte
                Dim PrefixSizeValue As Long
                Dim Result() As Byte = New Byte() {}
                Dim vList As New List(Of Byte)

                Select Case stPrivate.Mode
                    Case CMemoryFile_Writer.EnumMode.Parse
                        ' Nothing to read in this mode
                    Case CMemoryFile_Writer.EnumMode.Bytes
                        vList.AddRange(vArrayRead)
                        PrefixData = vList(0)
                        PrefixSizeValue = vList(1)
                        ' Read data into array
                        ReDim Result(PrefixSizeValue - 1)
                        For i = 0 To Result.Length - 1
                            Result(i) = vList(i + 2)
                        Next i

                        ' Get size
                        PrefixSize = BitConverter.ToInt32(Result, 0)
                        ' Remove index and prefix x 4 byte
                        vList.RemoveRange(0, PrefixSizeValue + 2)
                        ' Remove prefix 8
                        If vList.Count - PrefixSize > 0 Then
                            ' Everything past the stated length is padding and is cut; a stated
                            ' length at or beyond the remaining count leaves the list whole.
                            vList.RemoveRange(PrefixSize, vList.Count - PrefixSize)
                        End If

                        _PrepareArrayRead = vList.ToArray
                    Case CMemoryFile_Writer.EnumMode.Direct
                        vList.AddRange(vArrayRead)
                        _PrepareArrayRead = vList.ToArray
                End Select

                ' Clear
                Result = Nothing
                vList.Clear()
                vList = Nothing
            End Function

            ''' <summary>
            ''' Builds the frame for one payload inside vBytes and returns True when the payload
            ''' fit. Parse lays records into a ring: the last PrefixLength bytes hold the start of
            ''' the newest record, and the rest is a circular area of records, each a big-endian
            ''' length, the data and PrefixLength zero bytes that end the chain. Bytes replaces the
            ''' buffer with one record and its header; Direct replaces it with the raw payload. A
            ''' payload too large leaves vBytes untouched and returns False.
            ''' </summary>
            Private Function _PrepareArray(ByVal vArray() As Byte) As Boolean
                Dim vList As New List(Of Byte)
                Dim sText As String
                Dim i As Integer
                Dim lIndex, lCurrent As Long
                Dim vRet As Boolean
                Dim vSize As Integer
                Dim vData() As Byte
                Dim vDataSize() As Byte = New Byte() {}

                ' Funziona solo se array non è più grande
                Try
                    ' Data that does not fit is refused and nothing is framed: in Parse mode the ring
                    ' also holds the tail header and the record's prefix and terminator, in Bytes
                    ' mode Size already counts the 6 header bytes.
                    If vArray.Length <= stPrivate.Size - If(stPrivate.Mode = EnumMode.Parse, 3 * stPrivate.PrefixLength, If(stPrivate.Mode = EnumMode.Bytes, 6, 0)) Then
                        Select Case stPrivate.Mode
                            Case CMemoryFile_Writer.EnumMode.Parse
                                ' Scrivi array in memory

                                ' Scrivo prefix size
                                sText = stPrivate.ByteStartFromIndex.ToString("X").PadLeft(stPrivate.PrefixLength * 2, "0")
                                ' The tail header stores where this record starts, as hex padded
                                ' to two digits per byte and split into big-endian bytes; start 7
                                ' with PrefixLength 2 becomes 0007, the bytes 00 07. vSize, set
                                ' next, is the ring capacity, the buffer minus this header, so
                                ' records never run into it.
                                For i = 0 To sText.Length - 1 Step 2
                                    vList.Add(CByte("&H" & sText.Substring(i, 2)))
                                Next i

                                ' Prepare full last array
                                Array.Copy(vList.ToArray, 0, stPrivate.vBytes, stPrivate.vBytes.Length - stPrivate.PrefixLength, vList.Count)
                                ' Copio l'end index da dove tagliare deve essere
                                vSize = stPrivate.vBytes.Length - stPrivate.PrefixLength

                                ' Rimuovo tutto e abbord
                                vList.Clear()

                                ' Prefix size
                                sText = vArray.Length.ToString("X").PadLeft(stPrivate.PrefixLength * 2, "0")
                                ' The record length uses the same encoding, so 5 bytes give 00 05.
                                ' _Write never frames an empty payload, so an all-zero length only
                                ' ever marks the end of the records.
                                For i = 0 To sText.Length - 1 Step 2
                                    vList.Add(CByte("&H" & sText.Substring(i, 2)))
                                Next i

                                ' Prepare data
                                vList.AddRange(vArray)

                                ' Infine aggiungo un prefisso che sarà 0
                                For i = 1 To stPrivate.PrefixLength
                                    vList.Add(0)
                                Next i

                                ' The record now ends with PrefixLength zero bytes; the next
                                ' record is written on top of them, so a reader following the
                                ' chain stops after the newest record.
                                ReDim vData(-1)
                                vData = vList.ToArray

                                lIndex = 0
                                ' Copies the record in at most two pieces: up to the ring's end,
                                ' then the rest from offset 0. Example: with vSize 16382, start
                                ' 16378 and a 9-byte record, 4 bytes go to 16378 to 16381 and 5 to
                                ' 0 to 4, and the next start is 5 - 2 = 3, the terminator's
                                ' position.
                                While True
                                    ' Calcolo buffer da spedire
                                    lCurrent = vData.Length - lIndex
                                    ' Verifico che non vada oltre il max buffer length
                                    If stPrivate.ByteStartFromIndex + lCurrent > vSize Then
                                        lCurrent = vSize - stPrivate.ByteStartFromIndex

                                        Array.Copy(vData, lIndex, stPrivate.vBytes, stPrivate.ByteStartFromIndex, lCurrent)
                                        lIndex = lIndex + lCurrent
                                        stPrivate.ByteStartFromIndex = 0
                                    Else
                                        ' Carico array in memory
                                        Array.Copy(vList.ToArray, lIndex, stPrivate.vBytes, stPrivate.ByteStartFromIndex, lCurrent)

                                        ' Aggiorno pointer overflow
                                        stPrivate.ByteStartFromIndex += lCurrent - stPrivate.PrefixLength

                                        If stPrivate.ByteStartFromIndex >= vSize Then
                                            ' Reimposto a Buffer.Length - prefixSize
                                            stPrivate.ByteStartFromIndex -= vSize
                                        End If
                                        ' After a wrap that left less than the terminator at the
                                        ' start, the terminator begins before the end of the buffer.
                                        If stPrivate.ByteStartFromIndex < 0 Then stPrivate.ByteStartFromIndex += vSize

                                        Exit While
                                    End If
                                End While

                                ' Without wrapping the start moves to the terminator: from start 0
                                ' a 5-byte payload with PrefixLength 2 makes 00 05, the data and
                                ' 00 00, nine bytes at 0 to 8, and the next start becomes 9 - 2 =
                                ' 7.
                                vRet = True
                            ' The record number cycles 1 to 253 and is never 0, so even the first
                            ' write differs from the reader's initial record number of 0.
                            Case CMemoryFile_Writer.EnumMode.Bytes
                                ' Scrivi array in memory
                                stPrivate.SemaphoreIndex += 1
                                If stPrivate.SemaphoreIndex > 253 Then
                                    stPrivate.SemaphoreIndex = 1
                                End If
                                ' GetBytes of an Int32 gives 4 bytes in machine order, and their
                                ' count, 4, is stored before them so the reader knows how many to
                                ' read.
                                vDataSize = BitConverter.GetBytes(vArray.Length)
                                vList.Clear()
                                vList.Add(stPrivate.SemaphoreIndex)
                                vList.Add(vDataSize.Length)
                                vList.AddRange(vDataSize)
                                vList.AddRange(vArray)
                                ' Se inferiore all'array reimposto il buffer collegato
                                If vList.Count < stPrivate.vBytes.Length Then
                                    ' ReDim with upper bound n makes n + 1 zeros, one more than
                                    ' needed; the trim that follows cuts the list back to exactly
                                    ' the buffer length, which pads a short record with zeros.
                                    ReDim vDataSize(stPrivate.vBytes.Length - vList.Count)
                                    vList.AddRange(vDataSize)
                                End If
                                If vList.Count > stPrivate.vBytes.Length Then
                                    vList.RemoveRange(stPrivate.vBytes.Length, vList.Count - stPrivate.vBytes.Length)
                                End If

                                ReDim vData(-1)
                                vData = vList.ToArray
                                Array.Copy(vData, 0, stPrivate.vBytes, 0, stPrivate.vBytes.Length)

                                vRet = True
                            ' Direct keeps the payload as it is, zero-padded to the buffer length;
                            ' the length is not stored, so trailing zero bytes of the payload
                            ' cannot be told from padding.
                            Case CMemoryFile_Writer.EnumMode.Direct
                                ' Scrivi array in memory
                                vList.AddRange(vArray)
                                ' resize
                                If vList.Count < stPrivate.vBytes.Length Then
                                    ReDim vDataSize(stPrivate.vBytes.Length - vList.Count)
                                    vList.AddRange(vDataSize)
                                End If
                                If vList.Count > stPrivate.vBytes.Length Then
                                    vList.RemoveRange(stPrivate.vBytes.Length, vList.Count - stPrivate.vBytes.Length)
                                End If

                                ' Converti to array
                                ReDim vData(-1)
                                vData = vList.ToArray
                                Array.Copy(vData, 0, stPrivate.vBytes, 0, stPrivate.vBytes.Length)

                                vRet = True
                        End Select
                    End If
                Catch ex As Exception

                End Try

                _PrepareArray = vRet

                ' Clear
                vDataSize = Nothing
                vData = Nothing
                vList.Clear()
                vList = Nothing
                sText = Nothing
            End Function
#End Region
        End Class

        ''' <summary>
        ''' Opens an existing named map and reads it when _Read is called or on each tick of a
        ''' one-shot timer, 500 ms by default, that re-arms while running. Parse mode follows the
        ''' writer's ring of records and raises _evReceived with the new strings; Bytes mode reads
        ''' the single record and raises _evReceivedByte when it changed. System.Timers.Timer raises
        ''' Elapsed on a thread-pool thread when no SynchronizingObject is set, as here, so events
        ''' fired by the timer arrive off the UI thread. Calls go New, _Open, _Start, then _Stop and
        ''' Dispose.
        ''' </summary>
        Public Class CMemoryFile_Reader
            Implements IDisposable
            Private disposed As Boolean = False

#Region "Variabili"
            Private Structure S_Private
                Dim MemoryName As String
                Dim Size As Long
                Dim bFile As Boolean
                Dim bAccessor As Boolean
                Dim File As System.IO.MemoryMappedFiles.MemoryMappedFile
                Dim Accessor As System.IO.MemoryMappedFiles.MemoryMappedViewAccessor
                Dim vBytes() As Byte
                Dim ByteStartFromIndex As Long
                Dim PrefixLength As Integer
                ''' <summary>
                ''' True between _Start and _Stop; the timer handler re-arms the timer only while it
                ''' is set.
                ''' </summary>
                Dim bRunning As Boolean
                ''' <summary>
                ''' Parse mode: when set, the next read takes its start from the writer's tail
                ''' header instead of the reader's own position.
                ''' </summary>
                Dim bFirstTime As Boolean
                Dim Mode As CMemoryFile_Reader.EnumMode
                ''' <summary>
                ''' Bytes mode: the last record delivered, kept to detect change.
                ''' </summary>
                Dim LastRead As S_LastRead
            End Structure
            Private stPrivate As S_Private

            ''' <summary>
            ''' Starts with record number 0 and, once the constructor runs, a single zero byte, so
            ''' the first real record, numbered 1 to 253, counts as new.
            ''' </summary>
            Private Structure S_LastRead
                Dim SemaphoreIndex As Byte
                Dim vBytes() As Byte
            End Structure

            Public Enum EnumMode
                Parse = 0
                Bytes = 1
            End Enum
#End Region

#Region "Events"
            ''' <summary>
            ''' Both lists are cleared as soon as the handlers return, so a handler that needs the
            ''' data later must copy it. _evReceived carries the strings found in one read in ring
            ''' order; _evReceivedByte carries the payload of the changed record.
            ''' </summary>
            Public Event _evReceived(ByVal Value As List(Of String))
            Public Event _evReceivedByte(ByVal Value As List(Of Byte))
#End Region

#Region "Variabili"
            Private WithEvents tmrMain As System.Timers.Timer
#End Region

#Region "IDisposable"
            Public Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

            Private Sub Dispose(ByVal disposing As Boolean)
                If Not Me.disposed Then
                    If disposing Then
                    End If
                    Local_Finalize()
                    Me.disposed = True
                End If
            End Sub
#End Region

#Region "New e Destroy"
            ''' <summary>
            ''' Computes Size, PrefixLength and the buffer the same way as the writer, so passing
            ''' the writer's Size gives a view of the same length and the same header layout. The
            ''' timer is created disabled and one-shot with a 500 ms interval; _Start enables it.
            ''' </summary>
            Public Sub New(ByVal Mode As CMemoryFile_Reader.EnumMode, ByVal Size As Long)
                Dim sData As String

                ' LastRead gets one zero byte so the length comparison in the Bytes check has an
                ' array before anything has been delivered.
                ReDim stPrivate.LastRead.vBytes(0)
                stPrivate.Mode = Mode
                stPrivate.Size = Size
                If stPrivate.Size <= 0 Then
                    stPrivate.Size = 16384
                End If

                ' Dichiara buffer
                Select Case Mode
                    Case CMemoryFile_Reader.EnumMode.Parse
                        stPrivate.ByteStartFromIndex = 0
                        sData = stPrivate.Size.ToString("X")
                        stPrivate.PrefixLength = ((sData.Length Mod 2) + sData.Length) / 2
                    Case CMemoryFile_Reader.EnumMode.Bytes
                        ' Same six header bytes as the writer.
                        stPrivate.Size += 6
                End Select
                ReDim stPrivate.vBytes(stPrivate.Size - 1)

                tmrMain = New System.Timers.Timer
                tmrMain.AutoReset = False
                tmrMain.Interval = 500
                tmrMain.Enabled = False
                sData = Nothing

                ' Set semaphore first time
                stPrivate.bFirstTime = True
            End Sub

            ''' <summary>
            ''' Disables and disposes the timer before closing the map, so no new tick starts a read
            ''' on a closed view.
            ''' </summary>
            Private Sub Local_Finalize()
                ' Release resource
                If Not tmrMain Is Nothing Then
                    Try
                        tmrMain.Enabled = False
                        tmrMain.Dispose()
                    Catch ex As Exception

                    End Try
                    tmrMain = Nothing
                End If
                Me._Close()
                Try
                    stPrivate.vBytes = Nothing
                Catch ex As Exception

                End Try
            End Sub
#End Region

#Region "Funzioni pubbliche"
            ''' <summary>
            ''' Polling interval in milliseconds; System.Timers.Timer stores it as a Double and
            ''' rejects values of zero or below with an exception.
            ''' </summary>
            Public Property _CheckFileChangeInterval() As Integer
                Get
                    Return tmrMain.Interval
                End Get
                Set(ByVal value As Integer)
                    tmrMain.Interval = value
                End Set
            End Property

            ''' <summary>
            ''' Opens an existing map only, so it returns False until the writer has created it. The
            ''' name is stored even then, so a running timer retries on each tick. The view spans
            ''' vBytes' length, which has to match the writer's map.
            ''' </summary>
            Public Function _Open(ByVal MemoryName As String) As Boolean
                stPrivate.MemoryName = MemoryName
                If Not stPrivate.bFile Then
                    ' Apertura del file
                    Try
                        stPrivate.File = System.IO.MemoryMappedFiles.MemoryMappedFile.OpenExisting(MemoryName)
                        stPrivate.bFile = True
                    Catch ex As Exception

                    End Try
                End If
                If Not stPrivate.bAccessor AndAlso stPrivate.bFile Then
                    Try
                        stPrivate.Accessor = stPrivate.File.CreateViewAccessor(0, stPrivate.vBytes.Length)
                        stPrivate.bAccessor = True
                    Catch ex As Exception

                    End Try
                End If

                ' Return value of standard Open()
                Return stPrivate.bAccessor
            End Function

            ''' <summary>
            ''' Same test as the writer's _Exist: opens the name, releases it at once and ignores
            ''' this instance's own map.
            ''' </summary>
            Public Function _Exist(ByVal Name As String) As Boolean
                Dim Result As Boolean = False
                Dim Mmf As System.IO.MemoryMappedFiles.MemoryMappedFile

                Try
                    Mmf = System.IO.MemoryMappedFiles.MemoryMappedFile.OpenExisting(Name)
                    Result = True
                    Mmf.Dispose()
                Catch ex As Exception

                End Try

                _Exist = Result

                ' Clear
                Mmf = Nothing
            End Function

            Public Function _IsOpen() As Boolean
                Return stPrivate.bAccessor
            End Function

            ''' <summary>
            ''' Clears the flags and releases view and map but leaves the name and the timer as they
            ''' are: a running reader reopens the map on its next tick, so _Stop must come first to
            ''' close for good.
            ''' </summary>
            Public Sub _Close()
                stPrivate.bAccessor = False
                stPrivate.bFile = False

                ' Dispose stream
                Try
                    If Not stPrivate.Accessor Is Nothing Then
                        stPrivate.Accessor.Dispose()
                    End If
                Catch ex As Exception

                End Try
                stPrivate.Accessor = Nothing

                ' Dispose stream
                Try
                    If Not stPrivate.File Is Nothing Then
                        stPrivate.File.Dispose()
                    End If
                Catch ex As Exception

                End Try
                stPrivate.File = Nothing
            End Sub

            ''' <summary>
            ''' Marks the reader running and sets bFirstTime, so in Parse mode the first read jumps
            ''' to the newest record named in the tail header and skips older ones. The first read
            ''' comes one interval after the call.
            ''' </summary>
            Public Sub _Start()
                ' Set running
                stPrivate.bRunning = True
                ' reimposta semaforo
                stPrivate.bFirstTime = True
                ' Start timer
                tmrMain.Enabled = True
            End Sub

            ''' <summary>
            ''' Clearing bRunning stops a tick already in progress from re-arming the timer after it
            ''' finishes.
            ''' </summary>
            Public Sub _Stop()
                ' Set running
                stPrivate.bRunning = False
                tmrMain.Enabled = False
            End Sub

            ''' <summary>
            ''' Copies the whole view into vBytes and parses it; events are raised on the calling
            ''' thread, and any error is swallowed, including errors thrown by event handlers.
            ''' </summary>
            Public Sub _Read()
                If _IsOpen() Then
                    Try
                        stPrivate.Accessor.ReadArray(Of Byte)(0, stPrivate.vBytes, 0, stPrivate.vBytes.Length)
                        _PrepareArray()
                    Catch ex As Exception

                    End Try
                End If
            End Sub
#End Region

#Region "Funzioni di preparazione array"
            ''' <summary>
            ''' Parse mode walks records from the reader's position: it reads a PrefixLength-byte
            ''' length, stops at an all-zero one, otherwise copies that many bytes, wrapping at the
            ''' tail header, decodes them as UTF-8 and moves on. Example after one 5-byte write:
            ''' header 00 00 gives start 0, length 00 05 gives bytes 2 to 6, and the length at 7 is
            ''' 00 00, so one string is raised and the next read begins at 7, where the writer's
            ''' next record starts. Bytes mode reads the single record and compares it with the last
            ''' one delivered.
            ''' </summary>
            Private Sub _PrepareArray()
                Dim i, PrefixSize As Integer
                Dim LastIndex, vCurrent, Counter As Long
                Dim bFind As Boolean
                Dim sPrefix As String
                Dim PrefixData As Byte
                Dim PrefixSizeValue As Long
                Dim bDifferent As Boolean
                Dim vBuffer() As Byte = New Byte() {}
                Dim vList As New List(Of Byte)
                Dim vListString As New List(Of String)
                Dim LastLength As Long
                Dim cData As Long
                Dim sCData As String

                Select Case stPrivate.Mode
                    Case CMemoryFile_Reader.EnumMode.Parse
                        While True
                            ' Azzero semaforo di trovato
                            bFind = False
                            ' Copio header
                            If stPrivate.bFirstTime Then
                                stPrivate.bFirstTime = False
                                sPrefix = ""
                                For i = stPrivate.PrefixLength To 1 Step -1
                                    sPrefix &= stPrivate.vBytes(stPrivate.vBytes.Length - i).ToString("X").PadLeft(2, "0")
                                Next i
                                ' The tail header is rebuilt as hex text from its bytes; 00 07
                                ' becomes 0007, which is 7.
                                stPrivate.ByteStartFromIndex = CInt("&H" & sPrefix)
                            End If
                            ' Copio dati a partire dall'indice
                            sPrefix = ""
                            LastIndex = stPrivate.vBytes.Length - stPrivate.PrefixLength
                            vCurrent = stPrivate.ByteStartFromIndex
                            ' Lettura prefix size
                            For i = 1 To stPrivate.PrefixLength
                                sPrefix &= stPrivate.vBytes(vCurrent).ToString("X").PadLeft(2, "0")
                                ' Any nonzero byte makes this a real length; only an all-zero
                                ' prefix, the terminator, ends the loop.
                                If stPrivate.vBytes(vCurrent) <> 0 Then
                                    bFind = True
                                End If
                                ' Incremento Current
                                vCurrent += 1S
                                ' Positions wrap at LastIndex, the start of the tail header, so
                                ' the header is never read as ring data; a length split across the
                                ' end continues at offset 0.
                                If vCurrent >= LastIndex Then
                                    vCurrent = 0
                                End If
                            Next i
                            If bFind Then
                                ' Prefix size
                                PrefixSize = CInt("&H" & sPrefix)
                                Counter = vCurrent
                                If Counter >= LastIndex Then
                                    ' Start pointer to index = 0
                                    Counter = Counter - LastIndex
                                End If

                                ' Prepare buffer array
                                ReDim vBuffer(PrefixSize - 1)

                                stPrivate.ByteStartFromIndex = Counter
                                cData = 0L
                                While True
                                    ' A payload that fits before LastIndex is copied in one piece;
                                    ' otherwise the part up to LastIndex is copied, the remaining
                                    ' length shrinks by that amount and copying resumes at 0.
                                    ' Example: start 16380, length 5 and LastIndex 16382 copy 2
                                    ' bytes, then 3 from 0, leaving the position at 3.
                                    If stPrivate.ByteStartFromIndex + PrefixSize - 1 < LastIndex Then
                                        Array.Copy(stPrivate.vBytes, stPrivate.ByteStartFromIndex, vBuffer, cData, PrefixSize)
                                        ' Increment Pointer From Index
                                        stPrivate.ByteStartFromIndex += PrefixSize
                                        ' If <,nothing
                                        If stPrivate.ByteStartFromIndex >= LastIndex Then
                                            ' Start pointer to index = 0
                                            stPrivate.ByteStartFromIndex = stPrivate.ByteStartFromIndex - LastIndex
                                        End If
                                        Exit While
                                    Else
                                        ' Wrap around the end of the buffer
                                        LastLength = LastIndex - stPrivate.ByteStartFromIndex
                                        Array.Copy(stPrivate.vBytes, stPrivate.ByteStartFromIndex, vBuffer, cData, LastLength)
                                        PrefixSize -= LastLength
                                        cData += LastLength
                                        stPrivate.ByteStartFromIndex = 0
                                    End If
                                End While

                                ' Save text readed
                                sCData = Text.Encoding.UTF8.GetString(vBuffer)
                                ' Add
                                vListString.Add(sCData)
                                ' Limit cache record readed to 1000
                                If vListString.Count > 1000 Then
                                    vListString.Clear()
                                    stPrivate.bFirstTime = True
                                End If
                            Else
                                Exit While
                            End If
                        End While

                        ' Trigger events
                        If vListString.Count > 0 Then
                            ' Raised only when at least one record was read; the position already
                            ' points at the terminator, so the next read picks up only records
                            ' written after these.
                            RaiseEvent _evReceived(vListString)
                        End If
                    ' Bytes mode decodes the record with the same layout as the writer's
                    ' _PrepareArrayRead. Before the first write the map holds zeros, the size
                    ' count is 0, BitConverter gets an empty array and throws, and _Read swallows
                    ' the error, so nothing is raised.
                    Case CMemoryFile_Reader.EnumMode.Bytes
                        ' Set semaphore first time
                        stPrivate.bFirstTime = False
                        ' Load current memory map file
                        vList.AddRange(stPrivate.vBytes)
                        PrefixData = vList(0)
                        PrefixSizeValue = vList(1)
                        ' Read data into array
                        ReDim vBuffer(PrefixSizeValue - 1)
                        For i = 0 To vBuffer.Length - 1
                            vBuffer(i) = vList(i + 2)
                        Next i

                        ' Get size
                        PrefixSize = BitConverter.ToInt32(vBuffer, 0)
                        ' Remove index and prefix x 4 byte
                        vList.RemoveRange(0, PrefixSizeValue + 2)
                        ' Remove prefix 8
                        If vList.Count - PrefixSize > 0 Then
                            vList.RemoveRange(PrefixSize, vList.Count - PrefixSize)
                        End If

                        ' Verifico differenza
                        bDifferent = False
                        ' A new record number alone marks a change; with the same number the
                        ' payload is compared by length and then byte by byte.
                        If stPrivate.LastRead.SemaphoreIndex <> PrefixData Then
                            bDifferent = True
                        Else
                            If Not stPrivate.LastRead.vBytes.Length = vList.Count Then
                                bDifferent = True
                            Else
                                For i = 0 To vList.Count - 1
                                    If Not stPrivate.LastRead.vBytes(i) = vList(i) Then
                                        bDifferent = True
                                        Exit For
                                    End If
                                Next i
                            End If
                        End If

                        ' The payload is stored as a separate array before the event, because
                        ' vList itself is cleared when the handlers return.
                        If bDifferent Then
                            stPrivate.LastRead.SemaphoreIndex = PrefixData
                            stPrivate.LastRead.vBytes = Nothing
                            stPrivate.LastRead.vBytes = vList.ToArray

                            ' Read
                            RaiseEvent _evReceivedByte(vList)
                        End If
                End Select

                ' Clear
                vBuffer = Nothing
                vList.Clear()
                vListString.Clear()
                vListString = Nothing
                vList = Nothing
                sPrefix = Nothing
                sCData = Nothing
            End Sub
#End Region

#Region "Eventi timer e process"
            ''' <summary>
            ''' Each tick reopens the map if it is closed and a name is known, reads once, and
            ''' re-arms the one-shot timer only while running. Because the timer stays off during
            ''' the read, ticks never overlap and a slow read delays the next one instead of
            ''' stacking up; errors in open or read are ignored and polling continues.
            ''' </summary>
            Private Sub tmrMain_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrMain.Elapsed
                Dim sName As String

                Try
                    ' reset timer
                    Me.tmrMain.Enabled = False
                    If Not Me._IsOpen AndAlso Not String.IsNullOrEmpty(stPrivate.MemoryName) Then
                        sName = stPrivate.MemoryName
                        _Open(sName)
                    End If
                    Me._Read()
                Catch ex As Exception

                End Try
                Try
                    If stPrivate.bRunning Then
                        If Not Me.tmrMain Is Nothing Then
                            Me.tmrMain.Enabled = True
                        End If
                    End If
                Catch ex As Exception

                End Try

                ' Clear
                sName = Nothing
            End Sub
#End Region

        End Class
#End Region

#Region "Shortcut"
        ''' <summary>
        ''' Writes a shell shortcut at FilenameLink that points to FilenameExecutable through the
        ''' Windows Script Host COM object. An empty WorkingFolder is taken from _GetFolder on the
        ''' executable's path, and an empty IconName becomes the executable with icon index 0, the
        ''' first icon in the file. Any COM or file error returns False.
        ''' </summary>
        Public Function _Shortcut_Create(ByVal Description As String, ByVal FilenameLink As String, ByVal FilenameExecutable As String, Optional ByVal Arguments As String = "", Optional ByVal WorkingFolder As String = "", Optional ByVal IconName As String = "") As Boolean
            Dim ShellApp As New IWshRuntimeLibrary.WshShell
            Dim ShortCut As IWshRuntimeLibrary.IWshShortcut = Nothing

            Try
                If String.IsNullOrEmpty(WorkingFolder) Then
                    WorkingFolder = _GetFolder(FilenameExecutable)
                End If
                If String.IsNullOrEmpty(IconName) Then
                    IconName = FilenameExecutable & ",0"
                End If
                ' Io Uso la libreria Com di Windows Script Shell Objects
                ShortCut = DirectCast(ShellApp.CreateShortcut(FilenameLink), IWshRuntimeLibrary.IWshShortcut)
                ShortCut.TargetPath = FilenameExecutable
                ShortCut.Arguments = Arguments
                ShortCut.Description = Description
                ShortCut.WorkingDirectory = WorkingFolder
                ShortCut.IconLocation = IconName
                ShortCut.Save()
                _Shortcut_Create = True
            Catch ex As Exception
                _Shortcut_Create = False
            End Try

            ' Clear
            ShortCut = Nothing
            ShellApp = Nothing
        End Function
#End Region

    End Module

End Namespace
