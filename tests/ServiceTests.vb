Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' Each test drives one service helper through its public members and checks the results on disk,
''' in the log text or in shared counters. Tests that write to LogFile call
''' TestLog.EnsureInitialised first, so the process-wide log points at its own temporary folder.
''' </summary>
Public Class ServiceTests

    <Fact>
    Public Sub S1_LogFileWritesEntriesObeysSwitchesAndDeletesOldHistory()
        TestLog.EnsureInitialised()
        ' The expected name is the base name, an underscore, today's date as yyyyMMdd and ".log",
        ' so FoundationTests gets one file per day.
        Assert.Equal(TestLog.NAME & "_" & Date.Today.ToString("yyyyMMdd") & ".log", LogFile.LogFileName)
        ' A fresh GUID tags this run's entries, so the assertions cannot match lines that earlier
        ' tests wrote into the same daily file.
        Dim marker = Guid.NewGuid.ToString
        ' With trace off and warnings on globally, the warning entry must appear and the plain
        ' trace entry must not.
        LogFile.WriteTraceEntries = False
        LogFile.WriteWarningEntries = True
        LogFile.EnterInformation("S1", marker & " information")
        LogFile.EnterError("S1", marker & " error")
        LogFile.EnterWarning("S1", marker & " warning")
        LogFile.EnterTrace("S1", marker & " hidden trace")
        ' The real error is wrapped in an AggregateException, and the assertions expect the inner
        ' exception's message to reach the file, not only the summary.
        LogFile.EnterException("S1", New AggregateException(New InvalidOperationException(marker & " inner")), "summary")
        Dim threadWithTrace As New Thread(Sub() LogFile.EnterTrace("S1", marker & " thread trace"))
        ' The thread is registered as On before it starts, so its trace entry gets through
        ' although trace is switched off globally.
        LogFile.RegisterThreadState(threadWithTrace, LogFile.WriteEntryEnum.On)
        threadWithTrace.Start()
        threadWithTrace.Join()
        ' Deregistered after Join, so the registration does not outlive the thread.
        LogFile.DeRegisterThreadState(threadWithTrace)
        Dim text = TestLog.ReadToday()
        ' The level name is padded to the width of "Information" and followed by " : ", the
        ' source, " : " and the message, which is why "Error" and "Warning" carry trailing spaces.
        Assert.Contains("Information : S1 : " & marker & " information", text)
        Assert.Contains("Error       : S1 : " & marker & " error", text)
        Assert.Contains("Warning     : S1 : " & marker & " warning", text)
        Assert.Contains(marker & " inner", text)
        Assert.Contains(marker & " thread trace", text)
        Assert.DoesNotContain(marker & " hidden trace", text)

        ' A file with the same base name, dated two months back, must be deleted.
        Dim old = Path.Combine(LogFile.LogFileDirectory, TestLog.NAME & "_" & Date.Today.AddMonths(-2).ToString("yyyyMMdd") & ".log")
        ' This name and the shorter "_old" name have the base name and an underscore but no date
        ' that parses; the asserts expect DeleteLogHistory to remove both.
        Dim undated = Path.Combine(LogFile.LogFileDirectory, TestLog.NAME & "_notadate.log")
        File.WriteAllText(old, "old")
        File.WriteAllText(undated, "?")
        Dim tooShort = Path.Combine(LogFile.LogFileDirectory, TestLog.NAME & "_old.log")
        File.WriteAllText(tooShort, "?")
        ' The base name followed by "_Sync_" and an old date must survive, so deletion tells a
        ' different base name apart rather than matching on the prefix alone.
        Dim otherBaseName = Path.Combine(LogFile.LogFileDirectory, TestLog.NAME & "_Sync_" & Date.Today.AddMonths(-2).ToString("yyyyMMdd") & ".log")
        File.WriteAllText(otherBaseName, "other")
        LogFile.DeleteLogHistory()
        Assert.True(File.Exists(otherBaseName))
        File.Delete(otherBaseName)
        Assert.False(File.Exists(old))
        Assert.False(File.Exists(undated))
        Assert.False(File.Exists(tooShort))
        ' Today's log is kept.
        Assert.True(File.Exists(LogFile.LogFilePathName))
    End Sub

    <Fact>
    Public Sub S9_SingleProcessingQueueProcessesAndReportsFailures()
        TestLog.EnsureInitialised()
        Dim processed As New Concurrent.ConcurrentBag(Of Integer)
        Dim failed As New Concurrent.ConcurrentBag(Of Integer)
        ' Item 3 throws inside ProcessAction; the queue must report it through QueuedItemFailed
        ' and still go on to item 4.
        Dim queue As New CsSingleProcessingQueue(Of Integer) With {.ProcessAction = Sub(i) If i = 3 Then Throw New InvalidOperationException("three") Else processed.Add(i)}
        AddHandler queue.QueuedItemFailed, Sub(sender, e) failed.Add(e.Item)
        For i = 1 To 4
            queue.Enqueue(i)
        Next
        ' Items are processed on another thread, so the test polls for up to 10 seconds until each
        ' of the four has landed in exactly one bag.
        Assert.True(SpinWait.SpinUntil(Function() processed.Count + failed.Count = 4, 10000))
        ' A ConcurrentBag has no order, so the results are sorted before comparing.
        Assert.Equal({1, 2, 4}, processed.OrderBy(Function(i) i))
        Assert.Equal({3}, failed)
    End Sub

    <Fact>
    Public Sub S9_BatchProcessorRetriesAndRemovesAnItemThatKeepsThrowing()
        TestLog.EnsureInitialised()
        Dim attempts As New Concurrent.ConcurrentDictionary(Of String, Integer)
        Dim removed As New ManualResetEventSlim
        Dim removedItem As String = Nothing
        ' Attempts are counted per item. "good" returns True at once, "later" returns False on its
        ' first attempt and True on its second, and "bad" always throws.
        Dim processor As New CsThreadBatchProcessor(Of String)(Function(item)
                                                                   Dim count = attempts.AddOrUpdate(item, 1, Function(k, v) v + 1)
                                                                   If item = "bad" Then Throw New InvalidOperationException("bad item")
                                                                   Return Not (item = "later" AndAlso count < 2)
                                                               End Function) With {.MaximumNumberOfExceptionsPerItem = 2, .ReprocessFailedItemSleepCounter = 0}
        AddHandler processor.QueuedItemFailedRemoved, Sub(sender, e)
                                                          removedItem = e.Item
                                                          removed.Set()
                                                      End Sub
        processor.AddItemToProcess("good")
        processor.AddItemToProcess("later")
        processor.AddItemToProcess("bad")
        Assert.True(removed.Wait(10000))
        ' The removal of "bad" can come before the second attempt at "later", so this waits for it
        ' separately; GetOrAdd with 0 avoids a missing-key error before the first attempt.
        Assert.True(SpinWait.SpinUntil(Function() attempts.GetOrAdd("later", 0) >= 2, 10000))
        Assert.Equal("bad", removedItem)
        Assert.Equal(3, attempts("bad"))
        Assert.Equal(1, attempts("good"))
        Assert.Equal(2, attempts("later"))
    End Sub

    <Fact>
    Public Sub S10_CancellationTokenSourceProxyCancelsAndDiscards()
        ' Cancel comes before CancellationTokenSource is read, and the source read afterwards must
        ' already be cancelled.
        Dim early As New CancellationTokenSourceProxy
        early.Cancel()
        Assert.True(early.IsCancelled)
        Assert.True(early.CancellationTokenSource.IsCancellationRequested)
        Dim proxy As New CancellationTokenSourceProxy
        Dim token = proxy.CancellationTokenSource.Token
        ' Repeated reads give the same instance, so the token taken earlier sees the later Cancel.
        Assert.Same(proxy.CancellationTokenSource, proxy.CancellationTokenSource)
        proxy.Cancel()
        Assert.True(token.IsCancellationRequested)
        proxy.Discard()
        Assert.True(proxy.IsDiscarded)
        ' After Discard the property gives Nothing.
        Assert.Null(proxy.CancellationTokenSource)
    End Sub

    <Fact>
    Public Sub S11_DirectoriesAndTemporaryFolderCleanup()
        Dim temp = CsDirectory.TryGetTempPath()
        Assert.True(Directory.Exists(temp))
        ' A GUID in the folder name keeps repeated or parallel runs apart under the shared temp
        ' path.
        Dim folder = CsDirectory.EnsureDirectoryExists(Path.Combine(temp, "S11-" & Guid.NewGuid.ToString("N")))
        Assert.True(Directory.Exists(folder.FullName))
        Assert.True(CsDirectory.CanReadInFolder(folder.FullName))
        Assert.True(CsDirectory.CanWriteInFolder(folder.FullName))
        Assert.True(CsDirectory.PathExists(folder.FullName))
        Assert.False(CsDirectory.PathExists(Path.Combine(folder.FullName, "missing")))
        ' Extensions match regardless of case, so ".JPG" is recognised.
        Assert.True(CsDirectory.IsRecognisedImageFile("photo.JPG"))
        Assert.False(CsDirectory.IsRecognisedImageFile("notes.txt"))

        Dim oldFile = Path.Combine(folder.FullName, "old.tmp")
        Dim newFile = Path.Combine(folder.FullName, "new.tmp")
        File.WriteAllText(oldFile, "old")
        File.WriteAllText(newFile, "new")
        ' All three timestamps are set 20 days back, so the file counts as older than the 10-day
        ' limit whichever time is compared; the new file keeps today's times.
        File.SetLastWriteTime(oldFile, Date.Now.AddDays(-20))
        File.SetCreationTime(oldFile, Date.Now.AddDays(-20))
        File.SetLastAccessTime(oldFile, Date.Now.AddDays(-20))
        TempFolderCleanup.DeleteOldFilesInFolder(New DirectoryInfo(folder.FullName), 10)
        Assert.False(File.Exists(oldFile))
        Assert.True(File.Exists(newFile))
        Assert.True(CsDirectory.SafeDeleteFile(newFile))
        Assert.False(File.Exists(newFile))
        Assert.True(Directory.Exists(TempFolderCleanup.Get10DayRetentionTemporaryDirectory().FullName))
    End Sub

    <Fact>
    Public Sub S12_NetworkInterfaceFallsBackWhereTheWindowsCallFails()
        ' For loopback the test expects the failure value -1 from GetBestIndex, not an exception.
        Assert.Equal(-1, NetworkInterface.GetBestIndex(IPAddress.Loopback))
        Dim given = IPAddress.Parse("192.0.2.5")
        ' A literal IP address comes back as the same address.
        Assert.Equal(given, NetworkInterface.ConvertServerNameToIPAddress("192.0.2.5"))
        ' "." and a local path give Nothing rather than an address.
        Assert.Null(NetworkInterface.ConvertServerNameToIPAddress("."))
        Assert.Null(NetworkInterface.ConvertServerNameToIPAddress("C:\data"))
        ' Nothing given yields Nothing.
        Assert.Null(NetworkInterface.GetBestInterfaceSpeed(Nothing))
        Assert.Null(NetworkInterface.GetBestInterfaceToDestination(IPAddress.Loopback))
    End Sub

End Class
