' Stand-in for the AlphaVSS library (Alphaleonis.Win32.Vss), written for this project: VSS is a
' Windows service, absent under Mono on Linux. This file holds the backup components whose
' snapshot of a volume is that volume, live (see Vss.vb).
Imports System.Threading
Imports Alphaleonis.Win32.Filesystem

Namespace Alphaleonis.Win32.Vss

    ''' <summary>
    ''' Backup components whose snapshot sets are built in three steps: StartSnapshotSet opens a
    ''' set, AddToSnapshotSet queues volumes for it, and BeginDoSnapshotSet gives each queued volume
    ''' a shadow device name on a pool thread. Each device is registered with NativePath and
    ''' recorded in the shared SnapshotStore. DeleteSnapshotSet, or Dispose for the sets these
    ''' components made, unregisters the devices. Across the process only one set may be in creation
    ''' at a time, guarded by SnapshotStore.Creating.
    ''' </summary>
    Friend NotInheritable Class LiveVolumeImplementation
        Implements IVssImplementation

        Public Function CreateVssBackupComponents() As IVssBackupComponents Implements IVssImplementation.CreateVssBackupComponents
            Return New LiveVolumeBackupComponents()
        End Function
    End Class

    ''' <summary>The snapshots and sets of this process, shared by all backup components.</summary>
    Friend NotInheritable Class SnapshotStore
        Friend Const DevicePrefix As String = "\\?\GLOBALROOT\Device\HarddiskVolumeShadowCopy"

        Friend Shared ReadOnly Padlock As New Object
        Friend Shared ReadOnly Snapshots As New Dictionary(Of Guid, VssSnapshotProperties)
        Friend Shared ReadOnly Sets As New Dictionary(Of Guid, List(Of Guid))
        Friend Shared Creating As Boolean = False
        Private Shared _lastDevice As Integer = 0

        Private Sub New()
        End Sub

        Friend Shared Function NextDevice() As String
            Return DevicePrefix & Interlocked.Increment(_lastDevice).ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Removes a set and its devices; the number of snapshots removed.</summary>
        Friend Shared Function DeleteSet(snapshotSetId As Guid) As Integer
            SyncLock Padlock
                Dim ids As List(Of Guid) = Nothing
                If Not Sets.TryGetValue(snapshotSetId, ids) Then
                    Throw New VssObjectNotFoundException("The snapshot set " & snapshotSetId.ToString("B") & " was not found.")
                End If
                For Each id As Guid In ids
                    Dim props As VssSnapshotProperties = Nothing
                    If Snapshots.TryGetValue(id, props) Then
                        NativePath.UnregisterShadow(props.SnapshotDeviceObject)
                        Snapshots.Remove(id)
                    End If
                Next
                Sets.Remove(snapshotSetId)
                Return ids.Count
            End SyncLock
        End Function
    End Class

    Friend NotInheritable Class LiveVolumeBackupComponents
        Implements IVssBackupComponents

        Private ReadOnly _padlock As New Object
        Private _initialized As Boolean = False
        Private _disposed As Boolean = False
        Private _currentSet As Guid = Guid.Empty
        Private ReadOnly _pending As New List(Of KeyValuePair(Of Guid, String))   ' snapshot id -> volume
        Private ReadOnly _ownSets As New List(Of Guid)

        ''' <summary>
        ''' bcdXml is ignored, where VSS would resume from the saved backup components document it
        ''' holds.
        ''' </summary>
        Public Sub InitializeForBackup(bcdXml As String) Implements IVssBackupComponents.InitializeForBackup
            CheckNotDisposed()
            _initialized = True
        End Sub

        ''' <summary>
        ''' Every argument is ignored, unlike VSS, which records the backup type and component
        ''' selection for the writers.
        ''' </summary>
        Public Sub SetBackupState(selectComponents As Boolean, backupBootableSystemState As Boolean, backupType As VssBackupType, partialFileSupport As Boolean) Implements IVssBackupComponents.SetBackupState
            CheckInitialized()
        End Sub

        ''' <summary>No writers run here, so there is no metadata to wait for.</summary>
        Public Sub GatherWriterMetadata() Implements IVssBackupComponents.GatherWriterMetadata
            CheckInitialized()
        End Sub

        Public Function StartSnapshotSet() As Guid Implements IVssBackupComponents.StartSnapshotSet
            CheckInitialized()
            SyncLock _padlock
                If _currentSet <> Guid.Empty Then
                    Throw New VssSnapshotSetInProgressException("A snapshot set is already being built by these components.")
                End If
                SyncLock SnapshotStore.Padlock
                    If SnapshotStore.Creating Then
                        Throw New VssSnapshotSetInProgressException("Another snapshot set is being created.")
                    End If
                End SyncLock
                _currentSet = Guid.NewGuid()
                _pending.Clear()
                Return _currentSet
            End SyncLock
        End Function

        ''' <summary>Adds a volume ("C:\") to the set being built; the snapshot's id.</summary>
        Public Function AddToSnapshotSet(volumeName As String, providerId As Guid) As Guid Implements IVssBackupComponents.AddToSnapshotSet
            ' providerId is ignored; VSS uses it to choose the snapshot provider.
            CheckInitialized()
            SyncLock _padlock
                If _currentSet = Guid.Empty Then Throw New InvalidOperationException("No snapshot set has been started.")
                Dim native As String
                Try
                    native = NativePath.ToNative(volumeName)
                Catch ex As Exception
                    Throw New VssObjectNotFoundException("The volume " & volumeName & " was not found: " & ex.Message)
                End Try
                If Not Global.System.IO.Directory.Exists(native) Then
                    Throw New VssObjectNotFoundException("The volume " & volumeName & " was not found.")
                End If
                Dim id As Guid = Guid.NewGuid()
                _pending.Add(New KeyValuePair(Of Guid, String)(id, volumeName))
                Return id
            End SyncLock
        End Function

        ''' <summary>
        ''' Does nothing past the check, unlike VSS, which has the writers prepare for the backup.
        ''' </summary>
        Public Sub PrepareForBackup() Implements IVssBackupComponents.PrepareForBackup
            CheckInitialized()
        End Sub

        ''' <summary>Makes the snapshots of the set on a pool thread, then calls back.</summary>
        Public Function BeginDoSnapshotSet(userCallback As AsyncCallback, stateObject As Object) As IAsyncResult Implements IVssBackupComponents.BeginDoSnapshotSet
            CheckInitialized()
            Dim setId As Guid
            Dim volumes As List(Of KeyValuePair(Of Guid, String))
            SyncLock _padlock
                If _currentSet = Guid.Empty Then Throw New InvalidOperationException("No snapshot set has been started.")
                If _pending.Count = 0 Then Throw New InvalidOperationException("The snapshot set holds no volume.")
                SyncLock SnapshotStore.Padlock
                    If SnapshotStore.Creating Then
                        Throw New VssSnapshotSetInProgressException("Another snapshot set is being created.")
                    End If
                    SnapshotStore.Creating = True
                End SyncLock
                setId = _currentSet
                volumes = New List(Of KeyValuePair(Of Guid, String))(_pending)
                _currentSet = Guid.Empty
                _pending.Clear()
                _ownSets.Add(setId)
            End SyncLock

            Dim result As New SnapshotAsyncResult(stateObject)
            ThreadPool.QueueUserWorkItem(
                Sub()
                    Try
                        SyncLock SnapshotStore.Padlock
                            Dim ids As New List(Of Guid)
                            For Each volume In volumes
                                Dim device As String = SnapshotStore.NextDevice()
                                NativePath.RegisterShadow(device, volume.Value)
                                SnapshotStore.Snapshots(volume.Key) = New VssSnapshotProperties(volume.Key, setId, volume.Value, device)
                                ids.Add(volume.Key)
                            Next
                            SnapshotStore.Sets(setId) = ids
                        End SyncLock
                    Finally
                        SyncLock SnapshotStore.Padlock
                            SnapshotStore.Creating = False
                        End SyncLock
                        result.Complete()
                    End Try
                    If userCallback IsNot Nothing Then userCallback(result)
                End Sub)
            Return result
        End Function

        Public Function GetSnapshotProperties(snapshotId As Guid) As VssSnapshotProperties Implements IVssBackupComponents.GetSnapshotProperties
            CheckNotDisposed()
            SyncLock SnapshotStore.Padlock
                Dim props As VssSnapshotProperties = Nothing
                If SnapshotStore.Snapshots.TryGetValue(snapshotId, props) Then Return props
            End SyncLock
            Throw New VssObjectNotFoundException("The snapshot " & snapshotId.ToString("B") & " was not found.")
        End Function

        ''' <summary>A live volume has nothing to break away: the set stays until it is deleted.</summary>
        Public Sub BreakSnapshotSet(snapshotSetId As Guid, breakFlags As VssHardwareOptions) Implements IVssBackupComponents.BreakSnapshotSet
            CheckNotDisposed()
            SyncLock SnapshotStore.Padlock
                If Not SnapshotStore.Sets.ContainsKey(snapshotSetId) Then
                    Throw New VssObjectNotFoundException("The snapshot set " & snapshotSetId.ToString("B") & " was not found.")
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' forceDelete is ignored: the set's devices are removed whether or not anything still
        ''' reads through them.
        ''' </summary>
        Public Function DeleteSnapshotSet(snapshotSetId As Guid, forceDelete As Boolean) As Integer Implements IVssBackupComponents.DeleteSnapshotSet
            CheckNotDisposed()
            Return SnapshotStore.DeleteSet(snapshotSetId)
        End Function

        ''' <summary>Releases the snapshots these components made, as VSS does for a backup's snapshots.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _padlock
                If _disposed Then Return
                _disposed = True
                _currentSet = Guid.Empty
                _pending.Clear()
                For Each setId As Guid In _ownSets
                    Try
                        SnapshotStore.DeleteSet(setId)
                    Catch ex As VssObjectNotFoundException
                        ' already deleted
                    End Try
                Next
                _ownSets.Clear()
            End SyncLock
        End Sub

        Private Sub CheckNotDisposed()
            If _disposed Then Throw New ObjectDisposedException("IVssBackupComponents")
        End Sub

        Private Sub CheckInitialized()
            CheckNotDisposed()
            If Not _initialized Then Throw New InvalidOperationException("InitializeForBackup has not been called.")
        End Sub

        Private NotInheritable Class SnapshotAsyncResult
            Implements IAsyncResult

            Private ReadOnly _state As Object
            Private ReadOnly _done As New ManualResetEvent(False)
            Private _completed As Boolean = False

            Public Sub New(state As Object)
                _state = state
            End Sub

            Public Sub Complete()
                _completed = True
                _done.Set()
            End Sub

            Public ReadOnly Property IsCompleted As Boolean Implements IAsyncResult.IsCompleted
                Get
                    Return _completed
                End Get
            End Property

            Public ReadOnly Property AsyncWaitHandle As WaitHandle Implements IAsyncResult.AsyncWaitHandle
                Get
                    Return _done
                End Get
            End Property

            Public ReadOnly Property AsyncState As Object Implements IAsyncResult.AsyncState
                Get
                    Return _state
                End Get
            End Property

            Public ReadOnly Property CompletedSynchronously As Boolean Implements IAsyncResult.CompletedSynchronously
                Get
                    Return False
                End Get
            End Property
        End Class

    End Class

End Namespace
