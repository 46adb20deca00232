Imports System.Threading

''' <summary>Represents a Proxy class that handles canceling and discarding a cancellation token</summary>
Public Class CancellationTokenSourceProxy

  Private m_IsCancelled As Boolean
  Private m_IsDiscarded As Boolean
  Private m_CancellationTokenSource As CancellationTokenSource

#Region " Public Properties "

  ''' <summary>Gets a flag indicating if the this proxy has been cancelled</summary>
  Public ReadOnly Property IsCancelled As Boolean
    Get
      Return m_IsCancelled
    End Get
  End Property

  ''' <summary>Gets a flag indicating if the methods of this proxy will no longer return valid objects</summary>
  Public ReadOnly Property IsDiscarded As Boolean
    Get
      Return m_IsDiscarded
    End Get
  End Property

  ''' <summary>Gets the CancellationTokenSource created in a thread safe manner</summary>
  Public ReadOnly Property CancellationTokenSource As CancellationTokenSource
    Get
      ' After Discard this always returns Nothing, so callers must check before using the
      ' source.
      If Me.IsDiscarded Then Return Nothing
      If m_CancellationTokenSource Is Nothing Then
        Dim cts As New CancellationTokenSource
        ' Only the first caller installs its source. A caller that loses the race disposes its
        ' own, so every caller shares one instance.
        If Interlocked.CompareExchange(m_CancellationTokenSource, cts, Nothing) IsNot Nothing Then cts.Dispose()
      End If
      ' This returns whichever source won the exchange, not necessarily the one created in this
      ' call.
      Return m_CancellationTokenSource
    End Get
  End Property

#End Region

#Region " Public Methods "

  ''' <summary>Cancels the Cancellation Token contained within this proxy and Sets the IsCancelled Flag</summary>
  Public Sub Cancel()
    m_IsCancelled = True
    ' The source is created here if needed so that any token read later is already cancelled.
    ' After Discard the getter returns Nothing and only the IsCancelled flag is set.
    Dim cts As CancellationTokenSource = Me.CancellationTokenSource
    If cts IsNot Nothing Then cts.Cancel()
  End Sub

  ''' <summary>Discards the Cancellation Token contained within this proxy and Sets the IsDiscarded Flag</summary>
  Public Sub Discard()
    m_IsDiscarded = True
    ' The field is kept after disposal. The getter hides it through the IsDiscarded check.
    If m_CancellationTokenSource IsNot Nothing Then m_CancellationTokenSource.Dispose()
  End Sub

#End Region

End Class
