Imports System.IO

''' <summary>
''' Contains methods for cleaning up the application temporary directory.
''' </summary>
Public Module TempFolderCleanup

#Region "Directories"
  ''' <summary>
  ''' Folder name only. The actual retention comes from the daysToRetain a caller passes to
  ''' DeleteOldFilesInFolder.
  ''' </summary>
  Public Function Get01DayRetentionTemporaryDirectory() As DirectoryInfo
    Return CsDirectory.EnsureDirectoryExists(Path.Combine(CsDirectory.GetApplicationTemporaryDirectory().FullName, "01Day"))
  End Function

  Public Function Get10DayRetentionTemporaryDirectory() As DirectoryInfo
    Return CsDirectory.EnsureDirectoryExists(Path.Combine(CsDirectory.GetApplicationTemporaryDirectory().FullName, "10Day"))
  End Function
#End Region

#Region "Files"
  ''' <summary>
  ''' Delete every file in the given directory that is older than the retention days.
  ''' </summary>
  Public Sub DeleteOldFilesInFolder(ByVal directoryToClean As DirectoryInfo, ByVal daysToRetain As Integer)

    ' A Nothing or missing folder returns silently, with nothing logged.
    If ((Not (directoryToClean Is Nothing)) AndAlso directoryToClean.Exists) Then
      Try
        LogFile.EnterTrace("TempFolderCleanup.DeleteOldFilesInFolder", "Clearing files older than " & daysToRetain.ToString() & " day(s) from '" & directoryToClean.FullName & "'")

        ' Age is measured from creation time, not last write, and must be strictly greater than
        ' daysToRetain. With 1, a file 1.5 days old is deleted and one 23 hours old is kept. Only
        ' files directly in the folder are checked, not subfolders.
        For Each fileToDelete As FileInfo In directoryToClean.EnumerateFiles().Where(Function(f) (DateTime.UtcNow - f.CreationTimeUtc).TotalDays > daysToRetain)

          ' Turn off the read-only flag if it is set, so we can delete the file.

          Try
            ' A failure to clear the flag is logged, and the loop moves on to the next file.
            If (fileToDelete.IsReadOnly) Then
              fileToDelete.IsReadOnly = False
            End If
          Catch ex As FileNotFoundException
            LogFile.EnterException("TempFolderCleanup.DeleteOldFilesInFolder", ex, "While removing the read-only flag on a file.")
          Catch ex As IOException
            LogFile.EnterException("TempFolderCleanup.DeleteOldFilesInFolder", ex, "While removing the read-only flag on a file.")
          Catch ex As UnauthorizedAccessException
            LogFile.EnterException("TempFolderCleanup.DeleteOldFilesInFolder", ex, "While removing the read-only flag on a file.")
          Catch ex As ArgumentException
            LogFile.EnterException("TempFolderCleanup.DeleteOldFilesInFolder", ex, "While removing the read-only flag on a file.")
          End Try

          ' Files still read-only are skipped. A failed Delete is logged, and the loop moves on to
          ' the next file.
          If (Not fileToDelete.IsReadOnly) Then
            Try
              fileToDelete.Delete()
            Catch ex As IOException
              LogFile.EnterException("TempFolderCleanup.DeleteOldFilesInFolder", ex, "While deleting a file in the Temporary Folders")
            Catch ex As UnauthorizedAccessException
              LogFile.EnterException("TempFolderCleanup.DeleteOldFilesInFolder", ex, "While deleting a file in the Temporary Folders")
            End Try
          End If

        Next
      Catch ex As Exception
        ' Any failure here stops the pass; it is logged, not rethrown.
        LogFile.EnterException("TempFolderCleanup.DeleteOldFilesInFolder", ex, "While deleting Files in the Temporary Folders")
      End Try

    End If

  End Sub
#End Region

End Module
