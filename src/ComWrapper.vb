Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting

''' <summary>
''' A wrapper for COM objects.  It will release the COM object when the Dispose method is called.
''' </summary>
Public Module ComWrapper

    ''' <summary>
    ''' Holds a COM object and releases it on Dispose, so it can be used in a Using block.
    ''' </summary>
    Public Class ComWrapper(Of TComObject)
        Implements IDisposable

        Public Sub New(comObject As TComObject)
            ' Nothing is still accepted. The logged warning with the current stack trace is
            ' the only signal, and Dispose then skips the release.
            If (comObject Is Nothing) Then
                LogFile.EnterWarning("ComWrapper.New", GetType(TComObject).FullName & " is not set to an instance of an object." & vbCrLf & Environment.StackTrace)
            End If
            Me.m_ComObject = comObject
        End Sub


        Private m_ComObject As TComObject
        ''' <summary>
        ''' The wrapped COM object.
        ''' </summary>
        Public ReadOnly Property WrappedObject As TComObject
            Get
                Return m_ComObject
            End Get
        End Property


        ''' <summary>
        ''' The delegate to invoke the disposing of the member COM object.  Null means do nothing.
        ''' </summary>
        Public Property PreDisposedAction As Action(Of TComObject)


        Private m_IsDisposed As Boolean
        ''' <summary>
        ''' Whether or not this object has been disposed.
        ''' </summary>
        Public ReadOnly Property IsDisposed() As Boolean
            Get
                Return m_IsDisposed
            End Get
        End Property


        ''' <summary>
        ''' Disposes of the member COM object.
        ''' </summary>
        ''' <remarks>All pre disposing actions will be run before disposing.</remarks>
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Runs before the release, so the action can still use the object. It runs on
            ' the first Dispose call only, and also when the object is
            ' Nothing.
            If (Not Me.m_IsDisposed AndAlso Me.PreDisposedAction IsNot Nothing) Then
                Me.PreDisposedAction.Invoke(Me.m_ComObject)
            End If

            ' ReleaseComObject decrements the wrapper's reference count once; the flag keeps
            ' repeated Dispose calls from decrementing it again. An object that is not a COM
            ' object has nothing to release.
            If (Not Me.m_IsDisposed And Me.m_ComObject IsNot Nothing) AndAlso Marshal.IsComObject(Me.m_ComObject) Then
                Marshal.ReleaseComObject(Me.m_ComObject)
            End If

            Me.m_IsDisposed = True
        End Sub


        ''' <summary>
        ''' Releases the COM object.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose

            Dispose(True)

            GC.SuppressFinalize(Me)

        End Sub

    End Class


    ''' <summary>
    ''' Sets PreDisposedAction at construction; Nothing means no action runs before the release.
    ''' </summary>
    Public Function Wrap(Of TComObject)(ByVal comObject As TComObject, Optional ByVal preDisposedAction As Action(Of TComObject) = Nothing) As ComWrapper(Of TComObject)

        Return New ComWrapper(Of TComObject)(comObject) With {.PreDisposedAction = preDisposedAction}

    End Function

End Module
