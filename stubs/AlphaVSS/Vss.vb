' Stand-in for the AlphaVSS library (Alphaleonis.Win32.Vss), written for this project: VSS is a
' Windows service, absent under Mono on Linux. The snapshot of a volume here is that volume, live:
' DoSnapshotSet gives each volume of the set a device name \\?\GLOBALROOT\Device\HarddiskVolumeShadowCopyN
' (N counting up in this process), and the AlphaFS stand-in maps paths under that device back to the
' volume until the set is deleted (DeleteSnapshotSet, or Dispose of the components that made it, as
' VSS releases a backup's snapshots with its components).

Namespace Alphaleonis.Win32.Vss

    Public Enum VssBackupType
        Unknown = 0
        Full = 1
        Incremental = 2
        Differential = 3
        Log = 4
        Copy = 5
        Other = 6
    End Enum

    <Flags>
    Public Enum VssHardwareOptions
        None = 0
        MaskLuns = 1
        MakeReadWrite = 2
        RevertIdentityAll = 4
        RevertIdentityNone = 8
    End Enum

    ''' <summary>What is known of one snapshot.</summary>
    Public NotInheritable Class VssSnapshotProperties
        Friend Sub New(snapshotId As Guid, snapshotSetId As Guid, originalVolumeName As String, snapshotDeviceObject As String)
            Me.SnapshotId = snapshotId
            Me.SnapshotSetId = snapshotSetId
            Me.OriginalVolumeName = originalVolumeName
            Me.SnapshotDeviceObject = snapshotDeviceObject
        End Sub

        Public ReadOnly Property SnapshotId As Guid
        Public ReadOnly Property SnapshotSetId As Guid
        Public ReadOnly Property OriginalVolumeName As String
        ''' <summary>\\?\GLOBALROOT\Device\HarddiskVolumeShadowCopyN, without a trailing backslash.</summary>
        Public ReadOnly Property SnapshotDeviceObject As String
    End Class

    Public Class VssException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>Another snapshot set is being created.</summary>
    Public Class VssSnapshotSetInProgressException
        Inherits VssException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>No such snapshot, snapshot set or volume.</summary>
    Public Class VssObjectNotFoundException
        Inherits VssException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Interface IVssImplementation
        Function CreateVssBackupComponents() As IVssBackupComponents
    End Interface

    Public Interface IVssBackupComponents
        Inherits IDisposable
        Sub InitializeForBackup(bcdXml As String)
        Sub SetBackupState(selectComponents As Boolean, backupBootableSystemState As Boolean, backupType As VssBackupType, partialFileSupport As Boolean)
        Sub GatherWriterMetadata()
        Function StartSnapshotSet() As Guid
        Function AddToSnapshotSet(volumeName As String, providerId As Guid) As Guid
        Sub PrepareForBackup()
        Function BeginDoSnapshotSet(userCallback As AsyncCallback, stateObject As Object) As IAsyncResult
        Function GetSnapshotProperties(snapshotId As Guid) As VssSnapshotProperties
        Sub BreakSnapshotSet(snapshotSetId As Guid, breakFlags As VssHardwareOptions)
        Function DeleteSnapshotSet(snapshotSetId As Guid, forceDelete As Boolean) As Integer
    End Interface

    Public NotInheritable Class VssUtils
        Private Sub New()
        End Sub

        Public Shared Function LoadImplementation() As IVssImplementation
            Return New LiveVolumeImplementation()
        End Function
    End Class

End Namespace
