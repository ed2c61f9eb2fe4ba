Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Public Class SurroundingClass
        Private request_data As HttpWebRequest = TryCast(WebRequest.Create("https://10.0.251.161/sdk"), HttpWebRequest)

        Private Sub New()
        End Sub

        Public Shared Sub IgnoreBadCertificates()
            ' ignores all certificate-related errors
            ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf AcceptAllCertifications)
        End Sub

        Private Shared Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
            Return True
        End Function
    End Class

    ''' <summary>
    ''' A structure, so assigning one copies its fields, but the copies share the same DataStores
    ''' array, which is Nothing until assigned.
    ''' </summary>
    Public Structure EsxiServer_Structure
        Public NumberOfCPU As Integer
        Public NumberOfCoresPerCPU As Integer
        Public MemorySize As Double
        Public DataStores() As DataStore_Structure
        Public DataStoreInfo As String
        Public PowerState As String
    End Structure

    Public Structure DataStore_Structure
        Public Name_c As String
        Public TotalSize As Double
        Public UsedSpace As Double
        Public FreeSpace As Double
    End Structure

    ''' <summary>
    ''' DoSomethingToVM maps each value to one VM call: PowerOff and PowerOn start tasks, Reboot,
    ''' GracefulShutDown and Standby go through the guest OS, and ColdBoot resets the VM.
    ''' </summary>
    Public Enum ActionToDo
        PowerOn_VM
        PowerOff_VM
        Reboot_VM
        GracefulShutDown_VM
        MountEvteToTools_VM
        UnMountEvteToTools_VM
        Standby_VM
        ColdBoot_VM
    End Enum

    Private Enum ListCol
        Name
        DataStore
        Hearbeat
        OverallStat
        ConfigStat
        OS
        SrvMem
        Mem_e
        SrvCores
        CpuCores
        Snapshot
        Pwr
    End Enum

    ''' <summary>
    ''' Values index the sub-items of lstVMs rows: ColorTheList colours Tools_e (12) only when the
    ''' list has more than 12 columns, and SendToServer reads Uuid (13), so every row needs 14
    ''' sub-items.
    ''' </summary>
    Private Enum ListCol_VM
        Name
        DataStore
        GuestHeartBeatStatus
        OverallStatus
        ConfigStatus
        OperatingSystem
        ServerMemory
        Memory
        ServerCores
        CpuCores
        SnapshotInfo
        Power_e
        Tools_e
        Uuid
    End Enum

    ''' <summary>
    ''' Type is bracketed because it is a keyword; SendToServer uploads only rows whose Type
    ''' sub-item reads HARDWARE.
    ''' </summary>
    Private Enum ListCol_Sensor
        [Type]
        Health
        Name
        Value
    End Enum

    ''' <summary>
    ''' SendToServer reads all eight positions, so each datastore row needs sub-items 0 to 7.
    ''' </summary>
    Private Enum ListCol_DataStore
        Name
        Health
        Capacity
        Free
        UnUsed
        Type_e
        LastUpdate
        DataStore_ID
    End Enum

    Public Enum DoSomething_e
        CreateSnapshot_e
        DeleteSnapshot_e
    End Enum

End Class
