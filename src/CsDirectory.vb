' Gathers file-system helpers. TryGetTempPath probes the temp folder once through CanReadInFolder
' and CanWriteInFolder and caches both answers in module fields. GetApplicationTemporaryDirectory
' builds on GetApplicationDirectory, and both create missing folders through
' EnsureDirectoryExists. PathExists checks on a worker thread so a slow path cannot hold the
' caller past the timeout. IsRecognisedImageFile fills its extension list from the installed image
' decoders on first use.
Imports System.IO
Imports System.Drawing
Public Module CsDirectory

  ''' <summary>
  ''' Attempts to get the temporary path, but if it can't it throws a UnauthorizedException
  ''' </summary>
  ''' <exception cref="UnauthorizedAccessException">An exception to show the user their right are insufficient. 
  ''' For cals, this should containing read and write permissions to the Temp path.</exception>
  ''' <returns>The temporary path.</returns>
  Public Function TryGetTempPath() As String

    ' Each probe runs only on the first call; later calls reuse the cached flag, so permission
    ' changes during the run go unnoticed.
    If Not hasWritePermissionsInTemp.HasValue Then
      hasWritePermissionsInTemp = CanWriteInFolder(Path.GetTempPath())
    End If

    If Not hasReadPermissionsInTemp.HasValue Then
      hasReadPermissionsInTemp = CanReadInFolder(Path.GetTempPath())
    End If


    ' The case where both are missing is checked first so its message names both rights; the later
    ' checks each report a single missing right.
    If Not hasReadPermissionsInTemp AndAlso Not hasWritePermissionsInTemp Then
      Throw New UnauthorizedAccessException($"User does not have permission to {"Read or Write"} in the Temporary folder ({IO.Path.GetTempPath()}).")
    End If

    If Not hasReadPermissionsInTemp Then
      Throw New UnauthorizedAccessException($"User does not have permission to {"Read"} in the Temporary folder ({IO.Path.GetTempPath()}).")
    End If

    If Not hasWritePermissionsInTemp Then
      Throw New UnauthorizedAccessException($"User does not have permission to {"Write"} in the Temporary folder ({IO.Path.GetTempPath()}).")
    End If

    Return Path.GetTempPath()
  End Function

  ''' <summary>
  ''' Only UnauthorizedAccessException gives False; other errors, such as a missing folder, reach
  ''' the caller.
  ''' </summary>
  Public Function CanReadInFolder(folderLocation As String) As Boolean
    Try
      'this is only meaningful in that it causes an exception if it can't be read.
      Dim firstFound As String = Directory.EnumerateFileSystemEntries(folderLocation).FirstOrDefault()

      Return True
    Catch ex As UnauthorizedAccessException
      'swallow
      Return False
    End Try
  End Function

  Public Function CanWriteInFolder(folderLocation As String) As Boolean
    'adapted from 
    'https://stackoverflow.com/questions/1278398/c-sharp-check-directory-permissions-without-need-of-creating-actual-file

    Try
      ' A randomly named file opened with DeleteOnClose is removed when the Using block disposes
      ' the stream, so a passing probe leaves nothing behind.
      Using fileStream As IO.FileStream =
       File.Create(IO.Path.Combine(folderLocation,
                                   Guid.NewGuid().ToString()
                                   ),
                                   1,
                                   IO.FileOptions.DeleteOnClose
                                   )
        ' write permissions on the current folder
      End Using

      Return True

    Catch ex As UnauthorizedAccessException

      Return False
    End Try

  End Function

  ''' <summary>
  ''' Nothing means the folder has not been probed yet.
  ''' </summary>
  Private hasReadPermissionsInTemp As Boolean?
  Private hasWritePermissionsInTemp As Boolean?

  ''' <summary>
  ''' Builds LocalApplicationData\CompanyName\Title from the assembly info and creates any missing
  ''' folders.
  ''' </summary>
  Public Function GetApplicationDirectory() As DirectoryInfo
    Return CsDirectory.EnsureDirectoryExists(
                IO.Path.Combine(
                  Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                  My.Application.Info.CompanyName,
                  My.Application.Info.Title
                  )
      )
  End Function

  Public Function GetApplicationTemporaryDirectory() As DirectoryInfo
    Return CsDirectory.EnsureDirectoryExists(
                IO.Path.Combine(
                    CsDirectory.GetApplicationDirectory().FullName,
                    "Temp"
                    )
            )
  End Function

  ''' <summary>
  ''' Carries the path in and the answer out of the worker thread; Exists stays False unless
  ''' CheckPath completes.
  ''' </summary>
  Private Class PathExistsDelegate
    Public Exists As Boolean = False
    Public Path As String

    Public Sub CheckPath()
      Exists = Directory.Exists(Path)
    End Sub

  End Class

  Public Function PathExists(path As String, Optional ByVal timeOut As Integer = 5) As Boolean
    'timeout in seconds
    Dim pathChecker As New PathExistsDelegate() With {.Path = path}

    Dim checkThread As New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf pathChecker.CheckPath))
    checkThread.Start()
    ' timeOut is in seconds, so the default waits 5000 ms; a check that has not finished counts as
    ' missing.
    If checkThread.Join(timeOut * 1000) Then
      Return pathChecker.Exists
    Else
      checkThread.Abort()
      Return False
    End If


  End Function

  Public Function EnsureDirectoryExists(directoryLocation As String) As DirectoryInfo
    Return EnsureDirectoryExists(
      New DirectoryInfo(directoryLocation)
      )
  End Function

  ''' <summary>
  ''' Create also makes missing parent folders; an existing folder is returned as is.
  ''' </summary>
  Public Function EnsureDirectoryExists(directoryInfo As DirectoryInfo) As DirectoryInfo
    If Not directoryInfo.Exists Then
      directoryInfo.Create()
    End If
    Return directoryInfo
  End Function

  ''' <summary>
  ''' False covers both an absent file and a failed delete; only a failed delete is logged, with the
  ''' path.
  ''' </summary>
  Public Function SafeDeleteFile(deletePath As String) As Boolean
    If Not File.Exists(deletePath) Then
      Return False
    End If

    Try
      File.Delete(deletePath)
    Catch ex As Exception
      LogFile.EnterException(NameOf(CsDirectory) & "." & NameOf(SafeDeleteFile), ex, "Attempted to delete file " & deletePath)

      Return False
    End Try

    Return True
  End Function

  ''' <summary>
  ''' Filled once on first use and kept for the life of the module.
  ''' </summary>
  Private imageExtensions As List(Of String)

  Public Function IsRecognisedImageFile(fileName As String) As Boolean
    ' "photo.jpg" gives "*.jpg", which matches the decoder pattern "*.JPG" because the comparison
    ' ignores case.
    Dim extension As String = "*" & IO.Path.GetExtension(fileName)

    If String.IsNullOrWhiteSpace(extension) Then
      Return False
    End If

    'Find out whether extension is in image decoders

    If imageExtensions Is Nothing Then
      imageExtensions = New List(Of String)

      Dim codecs As Imaging.ImageCodecInfo() = Imaging.ImageCodecInfo.GetImageDecoders()

      ' A decoder lists its patterns like "*.BMP;*.DIB;*.RLE", so each pattern is split into a
      ' separate entry.
      imageExtensions.AddRange(codecs.SelectMany(Function(x) _
                                                   x.FilenameExtension.Split(";"c)))
    End If

    Return imageExtensions.Any(Function(x) _
                                 String.Equals(x,
                                               extension,
                                               StringComparison.CurrentCultureIgnoreCase))
  End Function

End Module
