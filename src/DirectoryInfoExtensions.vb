Option Strict On
Option Explicit On
Option Infer On

Imports System.IO
Imports System.Linq.Enumerable
Imports System.Runtime.CompilerServices

''' <summary>
''' Proivdes extension method support for the 'System.IO.DirectoryInfo' Class.
''' </summary>
''' <remarks>Auto-Inserted as a member of the 'System.IO.FileSystemInfo' Class in each Foundation Framework Project.</remarks>
<HideModuleName()>
Public Module DirectoryInfoExtensions
    ''' <summary>
    ''' Provides a more efficient means of accurately testing whether a directory is empty.
    ''' </summary>
    ''' <param name="thisDirectoryInfo">Mandatory. The directory to test.</param>
    ''' <returns>'True' if the directory is empty; otherwise, 'False'.</returns>
    ''' <remarks>
    ''' <para>This code is more than 7x faster than checking 'DirectoryInfo.GetFileSystemInfos.Count = 0' as the finish
    ''' point in the operation takes places at the first file system entry encountered rather than
    ''' enumerating all entries.</para>
    ''' <para>A directory can be considered empty for this method if it has no file system entries; files or child directories.</para>
    ''' <para>The original source that provided this function has been lost to time.</para>
    ''' </remarks>
    <Extension()>
    Public Function IsEmpty(ByVal thisDirectoryInfo As DirectoryInfo) As Boolean
        ' EnumerateFileSystemEntries yields entries lazily, so Any stops at the first file or
        ' subdirectory. A directory holding only hidden or system entries therefore still counts
        ' as not empty. A missing directory throws DirectoryNotFoundException instead of returning
        ' True.
        Return Not Directory.EnumerateFileSystemEntries(thisDirectoryInfo.FullName).Any
    End Function

End Module
