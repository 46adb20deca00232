Option Strict On
Option Explicit On
Option Infer On

Imports System.IO
Imports System.Linq.Enumerable
Imports System.Runtime.CompilerServices
Imports System.Threading


''' <summary>
''' Provides extension method support for the 'System.IO.FileSystemInfo' Class.
''' </summary>
''' <remarks>Auto-Inserted as a member of the 'System.IO.FileSystemInfo' Class in each Foundation Framework Project.</remarks>
<HideModuleName()>
Public Module FileSystemInfoExtensions

    ''' <summary>
    ''' Compiled accessor for the protected FullPath field, built by GetRawFullPath on first use.
    ''' Building it has no lock, so concurrent first calls may each compile one. Any of them gives
    ''' the same result, and the last assignment is kept.
    ''' </summary>
    Private FileSystemInfoFullPathFunction As System.Func(Of System.IO.FileSystemInfo, String)

    ''' <summary>
    ''' Provides a 'System.IO.FileSystemInfo.Exists' function with a time-out.
    ''' </summary>
    ''' <param name="thisFileSystemInfo">Mandatory. The item that the 'Exists' function is to be performed on.</param>
    ''' <param name="timeOut">Optional.  Default = 5 seconds. The time-out in seconds.</param>
    ''' <returns>'True' if the file system item exists within the specified time out period; otherwise, 'False'.</returns>
    ''' <remarks>
    ''' <para>As it is not possible to execute a called routine, in this case the 'System.IO.FileSystemInfo.Exists'
    ''' function, with a time out, a thread is abandoned if the called routine does not complete within the specified
    ''' time out period.</para>
    ''' <para>In this function we break with the normal habit of undertaking a Try-Catch to undertake unexpected Exceptions
    ''' as is seems that the consumer of this method does not wish to be provided with an error in the event that the
    ''' path is invalid, but simply wish to receive a 'False'. So we convert certain Exceptions, expected and unexpected,
    ''' into a Boolean result of 'False'.</para>
    ''' <para>The original source that provided this function has been lost to time.</para>
    ''' </remarks>
    <Extension()>
    Public Function ExistsWithTimeout(ByVal thisFileSystemInfo As FileSystemInfo,
                                      Optional ByVal timeOut As Integer = 5) As Boolean
        ' Written only by the worker thread. It is read only after Join has returned True, and the
        ' completed Join makes the write visible here.
        Dim executed As Boolean = False
        Dim thread = New Thread(
            Sub()
                executed = thisFileSystemInfo.Exists
            End Sub)
        thread.Start()
        ' Seconds to milliseconds, so the default of 5 waits 5000 ms. A negative timeOut makes
        ' Join throw, because -1 ms is the only negative wait it accepts. A value above 2147483
        ' overflows the Integer product and throws OverflowException.
        Dim waitMilliseconds As Integer = timeOut * 1000
        ' When the wait runs out, the worker is aborted and the result is False. That is the same
        ' result as an item that does not exist, so callers cannot tell a slow path from a missing
        ' one.
        If Not thread.Join(waitMilliseconds) Then
            thread.Abort()
            Return False
        Else
            Return executed
        End If
    End Function

    ''' <summary>
    ''' Provides a simple means of checking whether the path to a File System entry is too long.
    ''' </summary>
    ''' <param name="thisFileSystemInfo">Mandatory. The item that is to be checked.</param>
    ''' <returns>'True' if the the full path exceeds 260 characters; otherwise, 'False'.</returns>
    ''' <remarks>
    ''' <para>Although "long file names" have been supported since very early Win32 API calls,
    ''' some Windows API calls bound that path name to the old 8.3 file name limit of MS-DOS.</para>
    ''' <para>Some API calls (the unicode ones) have an effective maximum path length of about 32000 characters.
    ''' The max path length for file name are 260 characters (MAX_PATH): 259 characters, with 3 characters
    ''' reserved for the drive info and path separators, and 1 character reserved for a NULL that terminates
    ''' the string.</para>
    ''' <para>Some file system objects have a longer limit of 32767 bytes or characters e.g. files, folders.
    ''' Most others have a limit of 256 characters or bytes e.g. extensions, names.</para>
    ''' </remarks>
    <Extension()>
    Public Function IsFullPathTooLong(ByVal thisFileSystemInfo As FileSystemInfo) As Boolean
        Const MAX_PATH_LEN As Integer = 260
        ' The comparison is >=, so a path of exactly 260 characters already counts as too long and
        ' 259 does not.
        Return GetRawFullPath(thisFileSystemInfo).Length >= MAX_PATH_LEN
    End Function

    ''' <summary>
    ''' Provides a high-performance means of getting an object's 'System.IO.FileSystemInfo.FullPath' property,
    ''' as the standard property uses 'System.IO.Path.GetFullPath(OrigPath)' which brings the '260' character
    ''' limit with it.
    ''' </summary>
    ''' <param name="thisFileSystemInfo">Mandatory. The item that the 'System.IO.FileSystemInfo.FullPath' property belongs to.</param>
    ''' <returns>The 'System.IO.FileSystemInfo.FullPath' value as a 'String'.</returns>
    ''' <remarks>This code is significantly faster than reflection, as everything is strongly typed. Note that the
    ''' 'System.IO.FileSystemInfo.FullPath' property is protected. Which is why we use function, rather a property
    ''' extension. This might not suit everyone. See the comments for property extensions on Reflector for other
    ''' ways to accomplish this.</remarks>
    <Extension()>
    Public Function GetRawFullPath(ByVal thisFileSystemInfo As FileSystemInfo) As String
        ' The accessor is built once and then reused. Expression.Field looks the field up by name,
        ' including non-public instance fields. Compiling it avoids a reflection call on every
        ' read.
        If FileSystemInfoFullPathFunction Is Nothing Then
            Dim param As System.Linq.Expressions.ParameterExpression = System.Linq.Expressions.Expression.Parameter(GetType(FileSystemInfo))
            FileSystemInfoFullPathFunction =
                System.Linq.Expressions.Expression.Lambda(Of System.Func(Of System.IO.FileSystemInfo, String))(
                    System.Linq.Expressions.Expression.Field(param, "FullPath"), New System.Linq.Expressions.ParameterExpression() {param}).
                    Compile()
        End If
        ' Reads the stored field directly, without going through the FullName property.
        Return FileSystemInfoFullPathFunction(thisFileSystemInfo)
    End Function


End Module
