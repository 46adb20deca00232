Imports System.Threading

''' <summary>
''' Runs the given action on the first Dispose only; later calls do nothing. There is no finalizer,
''' so the action runs only if Dispose is called.
''' </summary>
Public Class Suppressor
    Implements IDisposable

    ' You can use Suppressor for any MULTI-THREADED boolean property value, it will return to the
    ' original property value only once ALL copies of the suppressor have been disposed. 

    Private m_DisposeAction As Action

    Public Sub New(DisposeAction As Action)
        m_DisposeAction = DisposeAction
    End Sub

#Region "IDisposable Support"

    ' To detect redundant calls
    Private disposedValue As Boolean



    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If m_DisposeAction IsNot Nothing Then
                    m_DisposeAction()
                End If
            End If
        End If
        ' A call with disposing False also marks the object disposed, so a later Dispose(True)
        ' skips the action.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class

''' <summary>
''' Counts the suppressors that are still undisposed. The actions fire only when the count goes from
''' 0 to 1 and from 1 to 0. With two nested suppressors, disposing the first takes the count from 2
''' to 1 and fires nothing; disposing the second fires whenUnsuppressedAction.
''' </summary>
Public Class SuppressorGenerator

    ' This class can be used to suppress boolean flags that need set when entering a method and unset 
    ' when that method has completed irrespective of how many exit points (evil multiple returns)
    ' there are in the method. The call to reset the flag to false would normally need occuring at 
    ' all exit points in a method but using a Suppressor we just need to declare a variable and 
    ' assign the result of calling the GetSuppressor function to it in the method we want to suppress. 
    ' Once that method completes the Suppressor will Dispose of itself and the IDisposable method 
    ' of disposing of a supressor will automatically reset the suppressed value held by the 
    ' SuppressorGenerator. Effectively it's just a boolean flag like 'IsInMethod' however that boolean
    ' can be so hard to get your head around if there are multiple exit points from a method.

    ' e.g. 
    ' Private m_Suppressor As SuppressorGenerator
    ' Private m_IsInMethod As Boolean
    ' Private Sub MyMethod()
    '       Using m_Suppressor.GetSuppressor
    ' ..do stuff 
    '           If Not Something Then Exit Sub
    ' ..do stuff 
    '       End Using
    ' End Sub

    Public Sub New(Optional whenSupressedAction As Action = Nothing, Optional whenUnsuppressedAction As Action = Nothing)
        m_WhenSuppressedAction = whenSupressedAction
        m_WhenUnsuppressedAction = whenUnsuppressedAction
    End Sub

    Private m_WhenSuppressedAction As Action
    Private m_WhenUnsuppressedAction As Action

    Private m_SuppressedCount As Integer
    Private Property Suppressed As Boolean
        Get
            Return Not Equals(m_SuppressedCount, 0)
        End Get
        Set(value As Boolean)
            If value = True Then
                ' Only the thread whose Increment gives 1 sees the 0 to 1 step, so
                ' whenSuppressedAction runs once per suppressed period.
                If Interlocked.Increment(m_SuppressedCount) = 1 Then
                    If m_WhenSuppressedAction IsNot Nothing Then
                        m_WhenSuppressedAction()
                    End If
                End If
            Else
                ' Each suppressor releases one count only, so only the last release sees 0.
                If Interlocked.Decrement(m_SuppressedCount) = 0 Then
                    If m_WhenUnsuppressedAction IsNot Nothing Then
                        m_WhenUnsuppressedAction()
                    End If
                End If
            End If
        End Set
    End Property

    Public Function IsSuppressed() As Boolean
        Return Suppressed
    End Function

    Public Function GetSuppressor() As Suppressor
        Suppressed = True

        ' Each suppressor releases exactly one count, because its own Dispose runs the action only
        ' once.
        Return New Suppressor(Sub()
                                  Suppressed = False
                              End Sub)
    End Function
End Class
