' Keeps an identity map of business entities per entity type, keyed by DataKey and held through
' weak references so the cache alone never keeps an entity alive. The public module functions find
' the InternalContext for the entity's type, creating it lazily in a concurrent dictionary, and
' delegate to it. GetEntity and RegisterEntity also piggyback a check that may start a background
' cleanup. Registration and cleanup coordinate per key through a second dictionary of flags: True
' while a registration holds the key, False while a cleanup removes it. Live
' DataContextCleanupSuppressor instances keep a shared counter above zero, which blocks cleanup.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Threading.Tasks

Public Module DataContext
    Private NotInheritable Class InternalContext
        ''' <summary>
        ''' Per-key ownership flags shared by RegisterEntity and CleanUpUnusedWeakReferences; an
        ''' entry exists only while one of them is working on that key.
        ''' </summary>
        Private m_RegistrationCache As ConcurrentDictionary(Of DataKey, Boolean)
        ''' <summary>
        ''' The identity map: one weak reference per key, whose Target becomes Nothing once the
        ''' entity has been garbage collected.
        ''' </summary>
        Private m_RegisteredEntityCache As ConcurrentDictionary(Of DataKey, WeakReference)

        Private Sub New()
            m_RegistrationCache = New ConcurrentDictionary(Of DataKey, Boolean)
            m_RegisteredEntityCache = New ConcurrentDictionary(Of DataKey, WeakReference)
        End Sub


        ''' <summary>
        ''' Returns a fresh, empty context on every call; GetInternalContext is what keeps one per
        ''' type.
        ''' </summary>
        Public Shared Function GetInternalContextInstance() As InternalContext
            Return New InternalContext()
        End Function


        ''' <summary>
        ''' Returns Nothing both when the key was never registered and when its entity has since
        ''' been collected.
        ''' </summary>
        Public Function GetEntity(Of TEntity As BusinessEntityBase)(key As DataKey) As TEntity
            Dim objWeakReference As WeakReference
            Dim result As TEntity

            objWeakReference = m_RegisteredEntityCache.GetValueOrDefault(key)

            If objWeakReference Is Nothing Then
                result = Nothing
            Else
                result = CType(objWeakReference.Target, TEntity)
            End If

            Return result
        End Function


        ''' <summary>
        ''' Works on a snapshot of live entities; references whose targets were collected yield
        ''' Nothing and are dropped.
        ''' </summary>
        Public Function GetEntities(Of TEntity As BusinessEntityBase)() As List(Of TEntity)
            Return m_RegisteredEntityCache.Values _
                .Select(Function(r) r.Target) _
                .OfType(Of TEntity) _
                .Where(Function(e) e IsNot Nothing) _
                .ToList()
        End Function


        ''' <summary>
        ''' Returns the canonical instance for the entity's key: a live cached entity wins over the
        ''' argument, otherwise the argument becomes the cached one. Callers must continue with the
        ''' returned object.
        ''' </summary>
        Public Function RegisterEntity(Of TEntity As BusinessEntityBase)(entity As TEntity) As TEntity
            Dim key As DataKey = entity.DataKey
            ' Succeeds only when no registration or cleanup holds this key; a successful call owns
            ' the flag and must remove it further down.
            Dim cacheWasRegistered As Boolean = m_RegistrationCache.TryAdd(key, True)
            Dim reference As WeakReference

            ' Reusing the stored reference keeps every thread locking and writing the same
            ' WeakReference object.
            reference = m_RegisteredEntityCache.GetValueOrDefault(key)
            If reference Is Nothing Then
                reference = New WeakReference(entity)
            End If
            Dim targetEntity = reference.Target
            ' Serialises revival, so a collected target is replaced by exactly one entity even
            ' when registrations race.
            SyncLock reference
                If reference.Target Is Nothing Then
                    reference.Target = entity
                End If
            End SyncLock

            ' The owner releases its flag straight away. A non-owner spins for up to 1000 ms: it
            ' stops on a True flag (another registration) or a missing one, and keeps waiting
            ' while False marks a cleanup in progress.
            If cacheWasRegistered Then
                m_RegistrationCache.TryRemove(key, Nothing)
            Else
                If Not (SpinWait.SpinUntil(Function()
                                               Dim existingCacheWasRegistered As Boolean
                                               If m_RegistrationCache.TryGetValue(key, existingCacheWasRegistered) Then
                                                   Return existingCacheWasRegistered
                                               Else
                                                   Return True 'If registration was removed, we quit spinning.
                                               End If
                                           End Function, 1000)) Then

                    ' Raised when a cleanup holds the key for longer than the one-second spin.
                    Throw New Exception("DataContext cleanup did not complete in a timely manner.")
                End If
            End If

            'Always do a TryAdd because we don't want to overwrite.
            If m_RegisteredEntityCache.TryAdd(key, reference) Then
                ' This reference is now stored, so its target, possibly just revived by the lock
                ' above, is the result.
                targetEntity = reference.Target
            Else
                ' Another thread stored its reference first, and that reference's live target wins
                ' over the passed entity.
                If m_RegisteredEntityCache.TryGetValue(key, reference) Then
                    targetEntity = reference.Target
                    If targetEntity Is Nothing Then
                        'Weak reference target must have been garbage collected.
                        'We could attempt to add it to the cache again, but let's just get the registered entity by calling this method again.
                        Return RegisterEntity(entity)
                    End If
                Else
                    'Attempt to get the registered entity may have failed because it was removed during cleanup.
                    'Call this method again to try to re-register it.
                    Return RegisterEntity(entity)
                End If
            End If

            Return CType(targetEntity, TEntity)
        End Function


        ''' <summary>
        ''' Removes map entries whose targets were collected. Claiming a key with a False flag stops
        ''' registrations racing the removal, and keys currently being registered are skipped until
        ''' a later pass. ConcurrentDictionary allows removal while it is being enumerated.
        ''' </summary>
        Public Sub CleanUpUnusedWeakReferences()
            'Let's keep this tight so it gets done quickly, but it may be considered a performance bottle neck of the cache.

            For Each i In m_RegisteredEntityCache
                Dim key As DataKey = i.Key
                Dim value As WeakReference = i.Value

                If value.Target Is Nothing Then
                    If (m_RegistrationCache.TryAdd(key, False)) Then
                        ' Checked again after claiming, because a registration may have revived
                        ' the target just before the flag was set.
                        If (value.Target Is Nothing) Then
                            m_RegisteredEntityCache.TryRemove(key, Nothing)
                        End If
                        ' Dropping the flag lets registrations spinning on this key continue.
                        m_RegistrationCache.TryRemove(key, Nothing)
                    End If
                End If
            Next
        End Sub

    End Class


    ''' <summary>
    ''' One context per entity runtime type, kept for the life of the process.
    ''' </summary>
    Private InternalContextCache As _
        New ConcurrentDictionary(Of Type, InternalContext)


    Public Function GetEntity(Of TEntity As BusinessEntityBase) _
        (primaryKey As DataKey) As TEntity
        ' Cleanup has no timer of its own; it is only considered on lookups and registrations.
        TryStartDataContextCleanupTask()

        Return GetInternalContext(GetType(TEntity)).GetEntity(Of TEntity)(primaryKey)
    End Function


    Public Function GetEntities(Of TEntity As BusinessEntityBase)() As List(Of TEntity)
        Return GetInternalContext(GetType(TEntity)).GetEntities(Of TEntity)()
    End Function


    Public Function RegisterEntity(Of TEntity As BusinessEntityBase) _
    (entity As TEntity) As TEntity
        TryStartDataContextCleanupTask()

        ' The context is chosen by the runtime type, while GetEntity uses TEntity, so lookups must
        ' name the concrete type to find an entity registered through a base-type parameter.
        Return GetInternalContext(entity.GetType()).RegisterEntity(Of TEntity)(entity)
    End Function

    ''' <summary>
    ''' Number of suppressors not yet disposed; any value above zero skips cleanup.
    ''' </summary>
    Private CleanupSuppressionCount As Integer

    Private Function GetInternalContext(entityType As Type) As _
        InternalContext

        ' Two racing threads may each build a context, but TryAdd keeps only the first and the
        ' indexer returns that stored one to everyone.
        If Not (InternalContextCache.ContainsKey(entityType)) Then
            InternalContextCache.TryAdd(entityType, InternalContext.GetInternalContextInstance())
        End If

        Return InternalContextCache(entityType)
    End Function

    Public Sub TryStartDataContextCleanupTask()
        'DataContext cache cleanup task
        If CleanupSuppressionCount > 0 Then
            Exit Sub
        End If

        ' Static locals are shared by all calls; the guard is 1 while some thread is deciding
        ' whether to start a cleanup.
        Static Dim multiInstanceGuard As Integer = 0
        Static Dim nextCleanupTime As Date = DateTime.Now.AddMinutes(1)
        ' Only the thread that flips the guard from 0 to 1 proceeds; the others return at once
        ' instead of waiting.
        If Interlocked.CompareExchange(multiInstanceGuard, 1, 0) = 0 Then
            If nextCleanupTime <= DateTime.Now Then
                ' Runs on a pool task that the caller never awaits; ToList snapshots the contexts
                ' first.
                Task.Factory.StartNew(Sub()
                                          InternalContextCache.ToList().ForEach(
                                              Sub(dc)
                                                  dc.Value.CleanUpUnusedWeakReferences()
                                              End Sub)
                                      End Sub)
                ' The next deadline counts from when this cleanup was started, not from when it
                ' finishes.
                nextCleanupTime = DateTime.Now.AddMinutes(1)
            End If
            multiInstanceGuard = 0
        End If
    End Sub


    ''' <summary>
    ''' Meant for a Using block, so that suppression ends when the block is disposed.
    ''' </summary>
    Public Function GetCleanupSuppressor() As DataContextCleanupSuppressor
        Return New DataContextCleanupSuppressor()
    End Function

    ''' <summary>
    ''' Suppresses registered entity cleanups by the caching mechanisms of the data context in order to 
    ''' improve performance during intensive entity creations.
    ''' </summary>
    Public Class DataContextCleanupSuppressor
        Implements IDisposable

        Public Sub New()
            Interlocked.Increment(DataContext.CleanupSuppressionCount)
        End Sub


#Region " IDisposable Support "
        ' Do not change or add Overridable to these methods.
        ' Put cleanup code in Dispose(ByVal disposing As Boolean).
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' A Static local in an instance method is per instance, so repeated Dispose calls
            ' decrement the count only once.
            Static Dim m_disposed As Boolean = False
            
            If Not (m_disposed) Then
                ' Releasing the last suppressor triggers a cleanup attempt, which still waits for
                ' the one-minute deadline.
                If Interlocked.Decrement(DataContext.CleanupSuppressionCount) = 0 Then
                    TryStartDataContextCleanupTask()
                End If
            End If
            
            m_disposed = True
        End Sub


#End Region

    End Class


End Module
