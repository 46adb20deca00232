Imports System.ComponentModel
Imports System.IO
Imports System.Threading.Tasks
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports Microsoft.Win32
Imports Microsoft.Office.Interop

Public Module MsOffice
    ''' <summary>
    ''' Selects which executable name GetComponentPath looks up under App Paths.
    ''' </summary>
    Private Enum OfficeComponent
        Word
        Excel
        Outlook
    End Enum

    Private Const OFFICE_2003_VERSION_NUMBER_MAJOR As Integer = 11
    Private Const OFFICE_2007_VERSION_NUMBER_MAJOR As Integer = 12
    Private Const OFFICE_2010_VERSION_NUMBER_MAJOR As Integer = 14

    ''' <summary>
    ''' Process names without ".exe", as Process.GetProcessesByName expects them; the Outlook name
    ''' is also handed to Process.Start.
    ''' </summary>
    Private Const EXCEL_APPLICATION_NAME As String = "EXCEL"
    Private Const EXCEL_FILE_FILTER_EXTENSIONS As String = "*.xl*;*.xlsx;*.xlsm;*.xlsb;*.xlam;*.xltx;*.xltm;*.xls;*.xlt;*.htm;*.html;*.mht;*.mhtml;*.xml;*.xla;*.xlm;*.xlw;*.odc;*.ods"
    Private Const EXCEL_FILE_FILTER_DESCRIPTION As String = "All Excel Files (*.xl*;*.xlsx;*.xlsm;*.xlsb;*.xlam;*.xltx;*.xltm;*.xls;*.xlt;*.htm;*.html;*.mht;*.mhtml;*.xml;*.xla;*.xlm;*.xlw;*.odc;*.ods)"
    ''' <summary>
    ''' Built as "description|patterns", the two-part form a file dialog's Filter property takes.
    ''' </summary>
    Public Const EXCEL_FILE_FILTER As String = EXCEL_FILE_FILTER_DESCRIPTION & "|" & EXCEL_FILE_FILTER_EXTENSIONS
    Private Const OUTLOOK_APPLICATION_NAME As String = "OUTLOOK"
    Private Const WORD_APPLICATION_NAME As String = "WINWORD"

    ''' <summary>
    ''' A Lazy(Of T) built this way uses the thread-safe ExecutionAndPublication mode, so each
    ''' Internal check runs at most once even when Initialise triggers all three on different
    ''' threads, and later callers get the stored result.
    ''' </summary>
    Private s_IsExcelInstalled As New Lazy(Of Boolean)(Function()
                                                           Return IsExcelInstalledInternal()
                                                       End Function)

    Private s_IsOutlookInstalled As New Lazy(Of Boolean)(Function()
                                                             Return IsOutlookInstalledInternal()
                                                         End Function)

    Private s_IsWordInstalled As New Lazy(Of Boolean)(Function()
                                                          Return IsWordInstalledInternal()
                                                      End Function)

    ''' <summary>
    ''' Runs the three presence checks in parallel so their results are cached before first use;
    ''' Parallel.Invoke returns only after all three finish, and the Outlook check may start
    ''' Outlook.
    ''' </summary>
    Public Sub Initialise()
        Parallel.Invoke(Sub() IsExcelInstalled(),
                        Sub() IsOutlookInstalled(),
                        Sub() IsWordInstalled())
    End Sub

    Public Function ExcelCellCharacterLimit() As Integer
        If IsExcel2007OrLaterInstalled() = False Then
            Return 900
        Else
            Return 32767
        End If
    End Function

    Public Function IsExcelInstalled() As Boolean
        Return (s_IsExcelInstalled.Value())
    End Function
    ''' <summary>
    ''' False when Excel is absent, because GetExcelVersion then yields 0.0.0.0.
    ''' </summary>
    Public Function IsExcel2007OrLaterInstalled() As Boolean
        Return GetExcelVersion().Major >= OFFICE_2007_VERSION_NUMBER_MAJOR
    End Function

    Private s_ExcelVersion As Version
    ''' <summary>
    ''' Computed on the first call and reused afterwards, so later calls never touch the registry or
    ''' COM again.
    ''' </summary>
    Public Function GetExcelVersion() As Version
        If s_ExcelVersion Is Nothing Then
            If IsExcelInstalled() = True Then
                ' Nothing here means no App Paths entry, a missing file, or a file version that
                ' Version cannot parse.
                s_ExcelVersion = GetProgramVersion(GetComponentPath(OfficeComponent.Excel))

                If (s_ExcelVersion Is Nothing) Then
                    ' Fallback: create an Excel instance from its CLSID and parse the Version
                    ' string it reports; New Version throws if that string is not in a major.minor
                    ' form.
                    Using excelApp = ComWrapper.Wrap(Of Excel.Application)(CType(Activator.CreateInstance(Marshal.GetTypeFromCLSID(New Guid("00024500-0000-0000-C000-000000000046"))), Excel.Application), Nothing)
                        s_ExcelVersion = New Version(excelApp.WrappedObject.Version)
                    End Using
                End If
            Else
                ' Sentinel for "not installed", so every comparison against the Office version
                ' constants is False.
                s_ExcelVersion = New Version(0, 0, 0, 0)
            End If
        End If
        Return s_ExcelVersion
    End Function
    ''' <summary>
    ''' Cheapest check first: a running EXCEL process proves installation; otherwise the ProgID
    ''' lookup, which returns Nothing rather than throwing when the ProgID is not registered. Only
    ''' if a step throws does the catch try creating the COM object from its CLSID, counting success
    ''' as installed and any failure as not.
    ''' </summary>
    Private Function IsExcelInstalledInternal() As Boolean
        Try
            If Process.GetProcessesByName(EXCEL_APPLICATION_NAME).Any = True Then
                Return True
            Else
                ' Use Type object to determine if Excel is installed
                Return (Type.GetTypeFromProgID("Excel.Application", False) IsNot Nothing)
            End If
        Catch
            ' Excel COM object might not return a Type in the above call.
            ' Try the following, which is slower than the above call
            Try
                ' Create object of office application type Excel
                Using excelApplicationObject = ComWrapper.Wrap(Of Excel.Application)(CType(Activator.CreateInstance(Marshal.GetTypeFromCLSID(New Guid("00024500-0000-0000-C000-000000000046"))), Excel.Application), Nothing)
                End Using
                ' Office application type Excel exists
                Return True
            Catch
                ' Office application type Excel not found - assume MS Office applications are not installed
                Return False
            End Try
        End Try
    End Function

    Public Function GetExcelColumnReference(ByVal columnIndex As Integer) As String
        ' column index is 1 based.
        ' Excel shows A=1, B=2 ... Z= 26, AA=27, AB=28 etc
        ' index mudulas 26:      A=1, B=2 ... Z= 0, AA=1, AB=2 etc

        ' so we need to reduce by 1 to get things to work
        ' Excel shows A=0, B=1 ... Z= 25, AA=26, AB=27 etc
        ' index mudulas 26:      A=0, B=1 ... Z= 25, AA=0, AB=1 etc
        Dim iRemainder As Integer = (columnIndex - 1) Mod 26
        ' integer divide by 26 to give the power value
        Dim iPowerValue As Integer = CInt((columnIndex - iRemainder) / 26)
        ' so column reference is recursive call
        Return If(iPowerValue > 0, GetExcelColumnReference(iPowerValue), String.Empty) &
               Convert.ToChar(65 + iRemainder).ToString()
    End Function

    <CLSCompliant(False)>
    Public Function GetOutlookApplicationInstance() As Outlook.Application
        ' Outlook is started first, if it is installed and not already running in this session,
        ' before the COM instance is requested.
        EnsureOutlookIsRunning()

        ' Returns Nothing when Outlook is not installed. Unlike the version lookups, the created
        ' object is not wrapped in ComWrapper, so releasing it is left to the caller.
        If IsOutlookInstalled = False Then
            Return Nothing
        Else
            ' Create the Outlook application
            Return CType(Activator.CreateInstance(Marshal.GetTypeFromCLSID(New Guid("0006F03A-0000-0000-C000-000000000046"))), Outlook.Application)
        End If
    End Function

    ''' <summary>
    ''' Counts only OUTLOOK processes in the same Windows session as this process, so an Outlook run
    ''' by another user logged on to the same machine does not count.
    ''' </summary>
    Public Function IsOutlookRunning() As Boolean
        If IsOutlookInstalled = False Then
            Return False
        Else
            Dim currentUserSID As Integer = Process.GetCurrentProcess.SessionId
            Return (From p As Process In Process.GetProcessesByName(OUTLOOK_APPLICATION_NAME) Where p.SessionId = currentUserSID).Any
        End If
    End Function

    Public Function IsOutlookInstalled() As Boolean
        Return (s_IsOutlookInstalled.Value())
    End Function
    Public Function IsOutlook2007OrLaterInstalled() As Boolean
        Return GetOutlookVersion().Major >= OFFICE_2007_VERSION_NUMBER_MAJOR
    End Function

    Private s_OutlookVersion As Version
    ''' <summary>
    ''' Same lookup order and caching as GetExcelVersion, applied to Outlook.
    ''' </summary>
    Public Function GetOutlookVersion() As Version
        If s_OutlookVersion Is Nothing Then
            If IsOutlookInstalled() = True Then
                s_OutlookVersion = GetProgramVersion(GetComponentPath(OfficeComponent.Outlook))

                If (s_OutlookVersion Is Nothing) Then
                    Using OLApp = ComWrapper.Wrap(Of Outlook.Application)(CType(Activator.CreateInstance(Marshal.GetTypeFromCLSID(New Guid("0006F03A-0000-0000-C000-000000000046"))), Outlook.Application), Nothing)
                        s_OutlookVersion = New Version(OLApp.WrappedObject.Version)
                    End Using
                End If
            Else
                s_OutlookVersion = New Version(0, 0, 0, 0)
            End If
        End If
        Return s_OutlookVersion
    End Function
    ''' <summary>
    ''' Exact match: true only for the 2007 major version, unlike the &gt;= checks around it.
    ''' </summary>
    Public Function IsOutlook2007Installed() As Boolean
        Return GetOutlookVersion().Major = OFFICE_2007_VERSION_NUMBER_MAJOR
    End Function
    Public Function IsOutlook2010OrLaterInstalled() As Boolean
        Return GetOutlookVersion().Major >= OFFICE_2010_VERSION_NUMBER_MAJOR
    End Function

    ''' <summary>
    ''' Process.Start returns without waiting for Outlook to be ready.
    ''' </summary>
    Private Sub EnsureOutlookIsRunning()
        If IsOutlookInstalled = True AndAlso Not IsOutlookRunning() Then
            Process.Start(OUTLOOK_APPLICATION_NAME)
        End If
    End Sub
    ''' <summary>
    ''' Installation is inferred rather than looked up. An Outlook process in this session means
    ''' yes; otherwise Outlook is launched by name, and any exception from the query or the launch
    ''' means no. The first call, often through Initialise, can therefore open Outlook as a side
    ''' effect.
    ''' </summary>
    Private Function IsOutlookInstalledInternal() As Boolean
        Try
            Dim currentUserSID As Integer = Process.GetCurrentProcess.SessionId
            If (From p As Process In Process.GetProcessesByName(OUTLOOK_APPLICATION_NAME) Where p.SessionId = currentUserSID).Any Then
                Return True
            Else
                ' Since we didn't find OUTLOOK.exe, we have to try running it and if that succeeds we'll assume it's installed because you can't run a program that's not present.
                Process.Start(OUTLOOK_APPLICATION_NAME)
                Return True
            End If
        Catch
            Return False
        End Try
    End Function

#Region "Word"
    Public Function IsWordInstalled() As Boolean
        Return (s_IsWordInstalled.Value())
    End Function
    Public Function IsWord2007OrLaterInstalled() As Boolean
        Return GetWordVersion().Major >= OFFICE_2007_VERSION_NUMBER_MAJOR
    End Function

    Private s_wordVersion As Version
    ''' <summary>
    ''' Same order as GetExcelVersion, except that Word gets a Quit callback where the Excel and
    ''' Outlook paths pass Nothing.
    ''' </summary>
    Public Function GetWordVersion() As Version
        If s_wordVersion Is Nothing Then
            If IsWordInstalled() = True Then
                s_wordVersion = GetProgramVersion(GetComponentPath(OfficeComponent.Word))

                If (s_wordVersion Is Nothing) Then
                    Dim wordAppType As Type = Marshal.GetTypeFromCLSID(New Guid("000209FF-0000-0000-C000-000000000046"))
                    ' The cast to Word._Application is needed because Word.Application exposes
                    ' both a Quit method and a Quit event, which makes a direct Quit call
                    ' ambiguous in VB.
                    Using wordApp = ComWrapper.Wrap(Of Word.Application)(
                        CType(Activator.CreateInstance(wordAppType), Word.Application), Sub(app As Word.Application) DirectCast(app, Word._Application).Quit())
                        s_wordVersion = New Version(wordApp.WrappedObject.Version)
                    End Using
                End If
            Else
                s_wordVersion = New Version(0, 0, 0, 0)
            End If
        End If
        Return s_wordVersion
    End Function
    ''' <summary>
    ''' Same order as the Excel check. The catch re-tests for a WINWORD process before creating a
    ''' Word instance from its CLSID; a successful creation means installed, and any exception means
    ''' not.
    ''' </summary>
    Private Function IsWordInstalledInternal() As Boolean
        Try
            If Process.GetProcessesByName(WORD_APPLICATION_NAME).Any = True Then
                Return True
            Else
                ' Use Type object to determine if Word is installed
                Return (Type.GetTypeFromProgID("Word.Application", False) IsNot Nothing)
            End If
        Catch
            ' Word COM object might not return a Type in the above call.
            ' Try the following, which is slower than the above call
            Try
                If Process.GetProcessesByName(WORD_APPLICATION_NAME).Any = True Then
                    Return True
                Else
                    Dim wordAppType As Type = Marshal.GetTypeFromCLSID(New Guid("000209FF-0000-0000-C000-000000000046"))
                    Using wordApplicationObject = ComWrapper.Wrap(Of Word.Application)(
                        CType(Activator.CreateInstance(wordAppType), Word.Application), Sub(app As Word.Application) DirectCast(app, Word._Application).Quit())
                    End Using
                    ' Office application type Word exists
                    Return True
                End If
            Catch
                ' Office application type Word not found - assume Word is not installed
                Return False
            End Try
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Any exception from reading or parsing the file version is swallowed, and the Nothing result
    ''' sends callers to their COM fallback.
    ''' </summary>
    Private Function GetProgramVersion(path As String) As Version
        If (File.Exists(path) = True) Then
            Try
                Dim versionInfoObj As FileVersionInfo = FileVersionInfo.GetVersionInfo(path)
                Return New Version(versionInfoObj.FileVersion)
            Catch ex As Exception
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the App Paths key for the executable from the per-user hive first, then the
    ''' per-machine hive. The first key found with a default (unnamed) value wins and that value is returned.
    ''' Returns Nothing when neither hive has the key.
    ''' </summary>
    Private Function GetComponentPath(component As OfficeComponent) As String
        Dim compName As String

        ' Case Else covers values outside the enum, which return Nothing without touching the
        ' registry.
        Select Case component
            Case OfficeComponent.Excel
                compName = "EXCEL.exe"
            Case OfficeComponent.Outlook
                compName = "OUTLOOK.exe"
            Case OfficeComponent.Word
                compName = "WINWORD.exe"
            Case Else
                Return Nothing
        End Select

        Using localCurrentUseAppRegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
            ' Disposed-key and permission errors are logged, and the search falls through to the
            ' machine hive; any other exception is logged and rethrown, ending the search.
            Try
                Using localAppRegKey As Microsoft.Win32.RegistryKey = localCurrentUseAppRegKey.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\App Paths\\" & compName, False)
                    If Not localAppRegKey Is Nothing AndAlso localAppRegKey.GetValue(String.Empty) IsNot Nothing Then
                        ' A key with no default value is skipped, and the search moves on to the
                        ' next hive.
                        Return localAppRegKey.GetValue(String.Empty).ToString
                    End If
                End Using
            Catch exObjectDisposed As ObjectDisposedException
                LogFile.EnterWarning("MsOffice.GetComponentPath.CurrentUser", "The Local Machine's Application Registry Key for " & compName & " is closed.")
                LogFile.EnterException("MsOffice.GetComponentPath.CurrentUser", exObjectDisposed, "Trying to get the verison of " & compName)
            Catch exSecurity As Security.SecurityException
                LogFile.EnterWarning("MsOffice.GetComponentPath.CurrentUser", "The User does not have permission to access the Registry Key for " & compName & ".")
                LogFile.EnterException("MsOffice.GetComponentPath.CurrentUser", exSecurity, "Trying to get the verison of " & compName)
            Catch ex As Exception
                LogFile.EnterException("MsOffice.GetComponentPath.CurrentUser", ex, "Trying to get the verison of " & compName)
                Throw
            End Try
        End Using

        ' Reached when the per-user hive had no usable entry or failed with one of the two logged
        ' errors; the same handling applies here, and Nothing results if this hive has no entry
        ' either.
        Using localMachineAppRegKey As RegistryKey = Registry.LocalMachine
            Try
                Using localAppRegKey As Microsoft.Win32.RegistryKey = localMachineAppRegKey.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\App Paths\\" & compName, False)
                    If Not localAppRegKey Is Nothing AndAlso localAppRegKey.GetValue(String.Empty) IsNot Nothing Then
                        Return localAppRegKey.GetValue(String.Empty).ToString
                    End If
                End Using
            Catch exObjectDisposed As ObjectDisposedException
                LogFile.EnterWarning("MsOffice.GetComponentPath.LocalMachine", "The Local Machine's Application Registry Key for " & compName & " is closed.")
                LogFile.EnterException("MsOffice.GetComponentPath.LocalMachine", exObjectDisposed, "Trying to get the verison of " & compName)
            Catch exSecurity As Security.SecurityException
                LogFile.EnterWarning("MsOffice.GetComponentPath.LocalMachine", "The User does not have permission to access the Registry Key for " & compName & ".")
                LogFile.EnterException("MsOffice.GetComponentPath.LocalMachine", exSecurity, "Trying to get the verison of " & compName)
            Catch ex As Exception
                LogFile.EnterException("MsOffice.GetComponentPath.LocalMachine", ex, "Trying to get the verison of " & compName)
                Throw
            End Try
        End Using

        Return Nothing
    End Function
End Module
