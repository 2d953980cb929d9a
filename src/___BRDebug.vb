Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Threading
Imports System.Windows.Threading
Imports System.Windows
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports GaldeLio.Common6
Imports System.Runtime.CompilerServices
Imports System.Collections.Concurrent
Imports System.Threading.Tasks
Imports System.Timers

''' <summary>
''' Provides debug functionality across all projects
''' </summary>
''' <remarks>
''' Uses DebugMode for finer control of debug output:<para />
''' <list type="bullet">
'''     <item><description>
'''         Off - no debug file output
'''     </description></item>
'''     <item><description>
'''         Debug - once off initialisation and only "necessary" debug information output 
'''     </description></item>
'''     <item><description>
'''         DebugMax - all debug information output including debug of routine startup, shutdown, data moves and screen refreshes
'''     </description></item>
''' </list>
''' </remarks>
Friend Class ___BRDebug
    ''' <summary>
    ''' Quickly add markers on which are ideal candidates for future logging flexibility (ie. EnterMethod)
    ''' </summary>
    Friend Const ENTER_PREFIX As String = "=> "
    Friend Const EXIT_PREFIX As String = "<= "
    ''' <summary>
    ''' Number of spaces by which to increase indenting.
    ''' </summary>
    Private Const INDENT_SIZE As Integer = 4
    ''' <summary>
    ''' Max number of (4 space) indents allowed before we reset (back to the far left)
    ''' </summary>
    Private Const MAX_INDENT_LEVELS As Integer = 25
    Private Const EXCEPTION_DIG_LEVEL As Integer = 3

    Private Shared _AddUnhandledExceptionHandlers As Boolean
    Private Shared _StartupFilePath As String
    Private Shared _CreatedEventHandlers As Boolean
    Private Shared ReadOnly _DebugLockObject As New Object()

#Region "Async write support"

    ''' <summary>
    ''' One pending log line with the file it must be appended to.
    ''' </summary>
    Private Structure DebugEntryStruct
        Public Filename As String
        Public Message As String

        Public Sub New(filename As String, message As String)
            Me.Filename = filename
            Me.Message = message
        End Sub
    End Structure
    Private Shared _AsynchronousWriteMode As Boolean = False
    Private Shared _LogQueue As New ConcurrentQueue(Of DebugEntryStruct)

    Private Shared _FlushTimer As Timers.Timer
    Private Shared _FlushInterval As TimeSpan = TimeSpan.FromMilliseconds(250)
    ''' <summary>
    ''' Integer flag used with Interlocked.Exchange: 1 while a flush runs, 0 otherwise.
    ''' </summary>
    Private Shared _IsFlushing As Integer = 0
#End Region

#Region "Shared Member Declarations"
    Private Shared _AppName As String = ""
    ''' <summary>
    ''' Holds the folder, the app subfolder and the file name stem without date or extension. Append
    ''' adds the rest on each write.
    ''' </summary>
    Private Shared _FilePath As New StringBuilder("")


    Private Shared _Initialising As Boolean = False
    Private Shared _Initialised As Boolean = False
    ''' <summary>
    ''' Long so Interlocked.Read and Exchange can be used on it.
    ''' </summary>
    Private Shared _IndentLevel As Long = 0
    Private Shared _DebugMode As DebugMode = DebugMode.Off
    Private Shared _DebugEnabled As Boolean = False
    Private Shared _SharedConfig As New DebugConfig
#End Region

#Region "Constructors/Statics"
    Public Sub New()
    End Sub

#End Region

#Region "Properties"
    Public Shared Property AddUnhandledExceptionHandlers As Boolean
        Get
            Return _AddUnhandledExceptionHandlers
        End Get
        Set(value As Boolean)
            _AddUnhandledExceptionHandlers = value
        End Set
    End Property

    Public Shared Function IsInitialised() As Boolean
        Return _Initialised
    End Function

    Public Shared Property DebugMode As DebugMode
        Get
            Return _DebugMode
        End Get
        Set(value As DebugMode)
            ' Setting through this property keeps _DebugEnabled and the shared config in step with
            ' the mode. Writing _DebugMode directly would not.
            _DebugMode = value
            _DebugEnabled = (_DebugMode <> DebugMode.Off)
            _SharedConfig.ForceDebugMode = value
        End Set
    End Property

    Public Shared ReadOnly Property DebugEnabled As Boolean
        Get
            Return _DebugEnabled
        End Get
    End Property

    Public Shared ReadOnly Property SharedConfig As DebugConfig
        Get
            Return _SharedConfig
        End Get
    End Property

    Public Shared ReadOnly Property AsynchronousWriteMode As Boolean
        Get
            Return _AsynchronousWriteMode
        End Get
    End Property
#End Region

#Region "Initialisation"

    Friend Shared Sub EnableLoggingToConsole()
        _SharedConfig.LogToConsole = True
    End Sub

    ''' <summary>
    ''' Only in DEBUG builds: when WAITFORDEBUGGER is on the command line, waits up to a minute for a debugger to attach, then breaks.
    ''' </summary>
    <Conditional("DEBUG")>
    Private Shared Sub WaitForDebugger()
        If SharedConfig?.CommandLineArgs Is Nothing Then Return
        If Not SharedConfig.CommandLineArgs.Any(Function(s)
                                                    If s.StartsWith("/") Then 'donT BE coNFUSED by slashES
                                                        s = Right(s, s.Length - 1)
                                                    End If
                                                    Return (s.ToUpper.Trim = "WAITFORDEBUGGER")
                                                End Function) Then Return

        Dim stopwatch = System.Diagnostics.Stopwatch.StartNew()
        While Not System.Diagnostics.Debugger.IsAttached
            If stopwatch.ElapsedMilliseconds > 60000 Then Return
            Thread.Sleep(50)
        End While

        System.Diagnostics.Debugger.Break()
    End Sub
#End Region

#Region "Debug File Cleanup, Exception handling and StartupLogging"

    ''' <summary>
    ''' The path is kept even if this write fails, so the unhandled exception handler still targets
    ''' it.
    ''' </summary>
    Private Shared Sub LogStartup(filePath As String, content As String)
        _StartupFilePath = filePath
        Try
            File.AppendAllText(filePath, content)
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub AddExceptionHandlers()
        _CreatedEventHandlers = True
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomainUnhandledException
    End Sub

    Private Shared Sub AppDomainUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Try
            Dim debugBuilder As New StringBuilder(String.Format("{0} UNHANDLED EXCEPTION: ", Now))
            If Not e.ExceptionObject Is Nothing AndAlso TypeOf (e.ExceptionObject) Is Exception Then
                Dim ex As Exception = DirectCast(e.ExceptionObject, Exception)

                debugBuilder.AppendLine(String.Format("Type: {0}", ex.GetType.Name))
                debugBuilder.AppendLine(String.Format("Message: {0}", ex.Message))
                Dim ctr As Integer = 1
                Dim exMsg As New StringBuilder(String.Format("EXCEPTION: {0}{1}{2}{1}", ex.Message, Environment.NewLine, ex.StackTrace))
                Dim innerEx As Exception = ex.InnerException
                While Not innerEx Is Nothing
                    exMsg.Append(String.Format("INNER EXCEPTION {0}: {1}{2}{3}{2}", ctr, innerEx.Message, Environment.NewLine, innerEx.StackTrace))
                    ctr += 1
                    ' At most three inner exceptions are recorded. ctr reaches 4 after the third,
                    ' and the loop stops there.
                    If ctr > EXCEPTION_DIG_LEVEL Then
                        Exit While
                    End If
                    innerEx = innerEx.InnerException
                End While
                debugBuilder.AppendLine(String.Format("HRESULT: 0x{0}", ex.HResult.ToString("X8")))
                debugBuilder.AppendLine(String.Format("Source: {0}", ex.Source))
                debugBuilder.AppendLine("StackTrace:")
                debugBuilder.AppendLine(ex.StackTrace)
                debugBuilder.Append(exMsg)
            End If

            ' A non-Exception object still gets the header line. Before InitDebug sets the startup
            ' path this write throws, and nothing is logged.
            File.AppendAllText(_StartupFilePath, debugBuilder.ToString)
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Initialise Debug"
    Public Shared Sub InitDebug()
        InitDebug(SharedConfig, False)

    End Sub


    ''' <param name="commandLineArgs">List of command line arguments. Recognised arguments: DEBUG, DEBUGMAX, DEBUGOFF (each optionally with "/" prefix), /DebugPath=c:\..., /BRPROCESSNAME=[Application Name], /LogToConsole. </param>
    Public Shared Sub InitDebug(commandLineArgs As List(Of String))
        InitDebug("", commandLineArgs, Nothing, Nothing, False)
    End Sub

    Public Shared Sub InitDebug(ByRef customFilePart As String, ByRef commandLineArgs As List(Of String))
        InitDebug(customFilePart, commandLineArgs, Nothing, Nothing, False)
    End Sub

    ''' <param name="commandLineArgs">List of command line arguments. Recognised arguments: DEBUG, DEBUGMAX, DEBUGOFF (each optionally with "/" prefix), /DebugPath=c:\..., /BRPROCESSNAME=[Application Name], /LogToConsole. </param>
    Public Shared Sub InitDebug(ByRef customFilePart As String, ByRef commandLineArgs As List(Of String), forceDebugMode As DebugMode?, debugFilesPath As String, forceReInitialise As Boolean)
        Dim configuration As New DebugConfig(customFilePart, commandLineArgs, forceDebugMode, debugFilesPath)
        InitDebug(configuration, forceReInitialise)

    End Sub
    Public Shared Sub InitDebug(config As DebugConfig, forceReInitialise As Boolean)
        ' Runs when forced, or when neither initialised nor part-way through initialising. The
        ' _Initialising flag stops a nested call from starting a second pass.
        If Not (forceReInitialise OrElse Not (_Initialised OrElse _Initialising)) Then Return
        If config Is Nothing Then config = _SharedConfig
        If config Is Nothing Then config = New DebugConfig()
        _SharedConfig = config

        _Initialising = True
        ' Reset so a forced re-initialise does not append onto the previous path.
        _FilePath = New StringBuilder("")
        Dim forceOffMode As Boolean = False
        Dim preferredProcessName As String = String.Empty
        Dim processStartTime As DateTime = Now
        If config.CommandLineArgs IsNot Nothing Then
            ' Command-line modes, /BRPROCESSNAME and /DebugPath are only read when no mode is
            ' forced or the forced mode is Off. A forced Debug or DebugMax overrides the command
            ' line.
            If Not config.ForceDebugMode.HasValue OrElse config.ForceDebugMode.Value = DebugMode.Off Then
                For Each arg As String In config.CommandLineArgs
                    ' Only the mode switches are case-insensitive. The StartsWith checks are
                    ' case-sensitive, so "/debugpath=" is ignored.
                    Select Case arg.ToUpper
                        Case "DEBUG", "/DEBUG"
                            config.ForceDebugMode = DebugMode.Debug
                        Case "DEBUGMAX", "/DEBUGMAX"
                            config.ForceDebugMode = DebugMode.DebugMax
                        Case "DEBUGOFF", "/DEBUGOFF"
                            ' DEBUGOFF wins whatever its position, because it is applied after the
                            ' loop, ahead of any DEBUG or DEBUGMAX.
                            forceOffMode = True
                        Case Else
                            If arg.StartsWith("/BRPROCESSNAME=") Then
                                Dim sEqualsPos As Integer = arg.IndexOf("=")
                                If sEqualsPos > -1 Then
                                    preferredProcessName = arg.Substring(sEqualsPos + 1)
                                End If
                            ElseIf arg.StartsWith("/DebugPath=", StringComparison.InvariantCulture) Then
                                Dim sEqualsPos As Integer = arg.IndexOf("=", StringComparison.InvariantCulture)
                                If sEqualsPos > -1 Then
                                    config.DebugFilesPath = arg.Substring(sEqualsPos + 1)
                                End If
                            End If
                    End Select
                Next
            End If

            If config.CommandLineArgs.Any(Function(s) s.Equals("/LogToConsole", StringComparison.InvariantCultureIgnoreCase)) Then
                EnableLoggingToConsole()
            End If

        End If


        If forceOffMode Then
            DebugMode = DebugMode.Off
        ElseIf config.ForceDebugMode.HasValue AndAlso config.ForceDebugMode.Value <> DebugMode.Off Then
            DebugMode = config.ForceDebugMode.Value
        End If

        ' The registry is only read when no debug path was given. That includes the async write
        ' flag, so a /DebugPath argument also leaves async mode as configured.
        If String.IsNullOrWhiteSpace(config.DebugFilesPath) Then
            Try
                Using regkey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio")
                    If regkey IsNot Nothing Then
                        ' Registry values cannot override DEBUGOFF or any mode set by code or the
                        ' command line. Values above DebugMax are capped to DebugMax.
                        If Not forceOffMode AndAlso Not config.ForceDebugMode.HasValue Then
                            Dim dMode As DebugMode = CType(regkey.GetValue("DebugMode", DebugMode.Off), DebugMode)
                            If dMode > DebugMode.Off Then
                                If dMode > DebugMode.DebugMax Then
                                    dMode = DebugMode.DebugMax
                                End If
                                DebugMode = dMode
                            End If
                        End If
                        config.DebugFilesPath = regkey.GetValue("DebugPath", "").ToString.Trim

                        Dim minfo As Object = regkey.GetValue("DebugAsynchronousWriteMode", CObj(0)) ' can be REG_DWORD, REG_SZ, REG_EXPAND_SZ, REG_MULTI_SZ or REG_QWORD.
                        ' A DWORD or QWORD converts as zero = False, anything else = True. A
                        ' string must read True, False or a number. Other values throw into the
                        ' Catch below, after the path is already set, and async mode stays as
                        ' configured.
                        config.AsynchronousWriteMode = CType(minfo, Boolean)
                    End If
                End Using
            Catch ex As Exception
            End Try
        End If

        If String.IsNullOrWhiteSpace(config.DebugFilesPath) Then
            ' With no configured path, logs go to the Windows drive, for example "C:\DebugFiles\".
            config.DebugFilesPath = Environment.GetEnvironmentVariable("WINDIR").Substring(0, 2) & Path.DirectorySeparatorChar & "DebugFiles"
        End If
        ' The trailing separator makes the app name appended below a subfolder rather than part of
        ' the folder name.
        If Not config.DebugFilesPath.ToString.EndsWith(Path.DirectorySeparatorChar) Then
            config.DebugFilesPath = config.DebugFilesPath & Path.DirectorySeparatorChar
        End If

        _FilePath.Append(config.DebugFilesPath)

        ' Log file name parts and folders are only built when logging is on. When it is off,
        ' _FilePath holds just the base folder.
        If DebugMode > DebugMode.Off Then
            _AppName = ""
            If String.IsNullOrWhiteSpace(preferredProcessName) Then
                Try
                    Using currentProcess As Process = Process.GetCurrentProcess()
                        processStartTime = currentProcess.StartTime
                        preferredProcessName = currentProcess.ProcessName
                        If preferredProcessName > "" Then
                            Dim removePostfix As String = ".vshost" ' Remove ".vshost" (from Visual Studio)
                            If preferredProcessName.EndsWith(removePostfix, StringComparison.InvariantCultureIgnoreCase) Then
                                preferredProcessName = preferredProcessName.Remove(preferredProcessName.Length - removePostfix.Length)
                            End If
                            ' Only the process name found here is sanitised. A /BRPROCESSNAME
                            ' value is used as given.
                            preferredProcessName = SanitiseFilename(preferredProcessName)
                        End If
                    End Using
                Catch ex As Exception
                End Try
            End If
            _AppName = preferredProcessName
            If Not String.IsNullOrWhiteSpace(_AppName) Then
                _FilePath.Append(_AppName & Path.DirectorySeparatorChar)
            End If
            Dim subDirectory As String = SanitiseFilename(If(config?.AppDebugFilesSubDirectory, ""))
            If subDirectory > "" Then _FilePath.Append(subDirectory & Path.DirectorySeparatorChar)
            Dim filePath As String = _FilePath.ToString
            If Not Directory.Exists(filePath) Then
                Try
                    Directory.CreateDirectory(filePath)
                Catch ex As Exception
                    ' If the log folder cannot be created, logging is switched off rather than
                    ' failing on every write.
                    DebugMode = DebugMode.Off
                End Try
            End If
            Dim appName As String = String.Empty
            If String.IsNullOrWhiteSpace(appName) Then
                Try
                    ' The file name stem is the assembly containing this class, not the process.
                    ' The result looks like "C:\DebugFiles\Player\Sub\Common", and Append adds
                    ' ".yyyyMMdd.log".
                    appName = Reflection.Assembly.GetExecutingAssembly.GetName.Name
                Catch ex As Exception
                End Try
            End If
            If String.IsNullOrWhiteSpace(appName) Then
                appName = "UnknownApplication"
            End If
            _FilePath.Append(appName)

            Try
                ' The startup log and the unhandled exception handler only apply when the calling
                ' assembly is an .exe.
                If Path.GetExtension(Reflection.Assembly.GetCallingAssembly.Location).Equals(".exe", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim startupBuilder As StringBuilder = New StringBuilder(String.Format("Started at {0}, command line: ", processStartTime))
                    If config.CommandLineArgs IsNot Nothing Then
                        startupBuilder.AppendLine()
                        For Each arg As String In config.CommandLineArgs
                            startupBuilder.Append(String.Format("{0} ", arg))
                        Next
                    End If
                    startupBuilder.AppendLine()
                    startupBuilder.AppendLine(String.Format("Computer:{0}", Environment.MachineName))
                    startupBuilder.AppendLine(String.Format("OS Version:{0}", Environment.OSVersion.ToString))
                    startupBuilder.AppendLine(String.Format("Processors: {0}", Environment.ProcessorCount))

                    ' The startup log leaves out the custom file part. Its path is also where
                    ' unhandled exceptions are written.
                    LogStartup(_FilePath.ToString & "." & System.DateTime.Now.ToString("yyyyMMdd") & ".Startup.log", startupBuilder.ToString)
                    ' The handler is added at most once per process, and only if
                    ' AddUnhandledExceptionHandlers was set before InitDebug.
                    If AddUnhandledExceptionHandlers AndAlso Not _CreatedEventHandlers Then AddExceptionHandlers()
                End If
            Catch ex As Exception
            End Try

        End If
        ' The resolved mode is written back so later calls that reuse SharedConfig start from it.
        ' Passing Nothing keeps the current flush interval.
        _SharedConfig.ForceDebugMode = DebugMode
        SetAsynchronousWriteMode(_SharedConfig.AsynchronousWriteMode, Nothing)

        _Initialised = True
        _Initialising = False
    End Sub

    Private Shared Function GetWpfComponentName() As String
        Try
            Return Reflection.Assembly.GetExecutingAssembly.GetName.Name
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    Public Shared Sub Cleanup()
        'delete debug files older than configured number of days
        Dim days As Integer = 10
        Try
            Using regkey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio", False)
                ' A missing key or a non-numeric value throws into the Catch, leaving the default
                ' of 10 days.
                days = regkey.GetValue("ExpireDebugsAfterDays", days)
            End Using
        Catch ex As Exception

        End Try

        Cleanup(TimeSpan.FromDays(days))
    End Sub

    Public Shared Sub Cleanup(maxDebugFileAge As TimeSpan)
        If String.IsNullOrWhiteSpace(SharedConfig.DebugFilesPath) Then Return
        Try
            ' Every *.log under the base folder is included, in all subfolders, so other
            ' applications' logs and startup logs share the same age limit. Files that fail are
            ' skipped one by one.
            For Each debugFilename As String In IO.Directory.GetFiles(SharedConfig.DebugFilesPath, "*.log", IO.SearchOption.AllDirectories)
                Try
                    Dim file As New IO.FileInfo(debugFilename)
                    ' For example, with 10 days a file last written 11 days ago is deleted. Both
                    ' sides are compared in UTC.
                    If (file.LastWriteTimeUtc + maxDebugFileAge) < Now.ToUniversalTime Then
                        IO.File.Delete(debugFilename)
                        ' Each deletion pauses 10 ms, so 300 deletions take at least 3 seconds.
                        ' CleanupAsync runs this on the thread pool.
                        Thread.Sleep(10)
                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub AppendException2(ex As Exception)
        AppendException(DebugMode, ex)
    End Sub
    Public Shared Sub AppendException2(ex As Exception, mode As DebugMode)
        AppendException(mode, ex)
    End Sub

    Public Shared Sub AppendException(mode As DebugMode, ByRef ex As Exception)
        ' Messages whose mode ranks above the current mode are dropped, as is a Nothing exception.
        If Not _DebugEnabled OrElse _DebugMode = DebugMode.Off OrElse mode > _DebugMode OrElse ex Is Nothing Then Return
        Dim ctr As Integer = 1
        Dim exMsg As New StringBuilder(String.Format("EXCEPTION: {3}: {0}{1}{2}{1}", ex.Message, Environment.NewLine, ex.StackTrace, ex.GetType.Name))
        Dim innerEx As Exception = ex.InnerException
        While Not innerEx Is Nothing
            exMsg.Append(String.Format("INNER EXCEPTION {0}: {4}: {1}{2}{3}{2}", ctr, innerEx.Message, Environment.NewLine, innerEx.StackTrace, innerEx.GetType.Name))
            ctr += 1
            ' The same limit as the unhandled handler: the outer exception plus up to three inner
            ' ones.
            If ctr > EXCEPTION_DIG_LEVEL Then
                Exit While
            End If
            innerEx = innerEx.InnerException
        End While
        Append(exMsg.ToString, mode)

    End Sub

    Public Shared Sub AppendFormat(mode As DebugMode, ByRef message As String, ParamArray args As Object())
        ' Formatting happens before Append checks the mode, so its cost is paid even when nothing
        ' is written. A message with stray braces throws FormatException to the caller.
        Append(String.Format(message, args), mode)
    End Sub

    Public Shared Sub Append2(mode As DebugMode, ByRef message As String)
        Append(message, mode)
    End Sub


    Public Shared Sub Append(ByRef message As String, Optional mode As DebugMode = DebugMode.Debug, Optional indent As DebugIndent = DebugIndent.NoIndent)
        If Not _DebugEnabled OrElse _DebugMode = DebugMode.Off OrElse mode > _DebugMode Then Return

        Select Case indent
            Case DebugIndent.DecrementBeforeWrite
                If Interlocked.Read(_IndentLevel) > 0 Then Interlocked.Decrement(_IndentLevel)
            Case DebugIndent.ResetIndentLevel
                Interlocked.Exchange(_IndentLevel, 0)
        End Select
        Dim currentCount As Integer = 0
        Try
            ' One indent level is shared by every thread, so enter and exit calls on different
            ' threads shift each other's indent.
            currentCount = Convert.ToInt32(_IndentLevel)
        Catch ex As Exception
        End Try
        ' A negative count is treated as zero so Space is never given a negative width.
        If currentCount < 0 Then currentCount = 0

        Dim startDateTime As DateTime = DateTime.Now
        ' Line layout: time, then (DebugMax only) working set, paged memory and thread count, then
        ' the managed thread id padded to 4 digits, then the indent and the message. For example,
        ' "14:03:07.125 0012 " followed by 8 spaces at level 2.
        Dim builder As StringBuilder = New StringBuilder(startDateTime.ToString("HH:mm:ss.fff"))
        Try
            Using currentProcess As Process = Process.GetCurrentProcess()
                With builder
                    If _DebugMode >= DebugMode.DebugMax Then
                        .Append(" ")
                        .Append(currentProcess.WorkingSet64.ToString.PadLeft(10))
                        .Append(" ")
                        .Append(currentProcess.PagedMemorySize64.ToString.PadLeft(10))
                        .Append(" ")
                        .Append(currentProcess.Threads.Count.ToString.PadLeft(3, "0"c))
                    End If
                    .Append(" ")
                    .Append(Thread.CurrentThread.ManagedThreadId.ToString.PadLeft(4, "0"c))
                    .Append(" ")
                    .Append(Space(currentCount * INDENT_SIZE))
                    .Append(message)
                    .Append(Environment.NewLine)
                End With
            End Using
        Catch ex As Exception
            ' If reading process data fails, the line holds the exception text in place of
            ' whatever had not yet been appended.
            builder.Append(String.Format(" (PROCINFOEXCEPTION: {0}) ", ex.ToString))
        End Try
        ' The file name is rebuilt on every call from today's date, so writes roll over to a new
        ' file at midnight. For example, "...\Common.Studio1.yyyyMMdd.log" when the custom part is
        ' "Studio1".
        Dim path As StringBuilder = New StringBuilder(_FilePath.ToString)
        With path
            If SharedConfig?.CustomFilePart > "" AndAlso SharedConfig.CustomFilePart.Trim.Length > 0 Then
                .Append(".")
                .Append(SharedConfig.CustomFilePart)
            End If
            .Append(".")
            .Append(System.DateTime.Now.ToString("yyyyMMdd")).Append(".log")
        End With
        If _SharedConfig.LogToConsole Then
            ' The console copy is written at once, even in async mode.
            Console.Write(_AppName & ":" & builder.ToString)
        End If

        If _AsynchronousWriteMode Then
            ' OPTIONAL ASYNC MODE
            ' Append to thread-safe queue buffer. Flushed periodically
            ' on a background thread...
            _LogQueue.Enqueue(New DebugEntryStruct(path.ToString(), builder.ToString()))
            ' Guarantee the flush timer exists even if Initialise didn't run yet (edge case)
            EnsureFlushTimerCreated()
            'Fast setters only; avoid heavy calls
            Try
                SyncLock _DebugLockObject
                    If _FlushTimer IsNot Nothing Then
                        Dim targetIntervalMs As Double = Math.Max(1.0, _FlushInterval.TotalMilliseconds)
                        If Not _FlushTimer.Interval.Equals(targetIntervalMs) Then _FlushTimer.Interval = targetIntervalMs

                        ' While fewer than 200 entries are pending, each Append restarts the
                        ' countdown, so the flush waits until logging pauses for one interval (250
                        ' ms by default). From 200 entries on, a running countdown is left alone,
                        ' so a steady stream cannot keep putting the write off.
                        If _LogQueue.Count < 200 Then
                            _FlushTimer.Stop()
                            _FlushTimer.Start()
                        Else
                            ' under heavy load we don't keep postponing the flush, so the backlog still drains
                            If Not _FlushTimer.Enabled Then _FlushTimer.Start()
                        End If
                    End If
                End SyncLock
            Catch ex As Exception
            End Try

        Else
            ' Default legacy approach: write synchronously to file...
            Try
                SyncLock _DebugLockObject
                    File.AppendAllText(path.ToString, builder.ToString)
                End SyncLock
            Catch ex As DirectoryNotFoundException
                Try
                    Dim pathOnly As String = IO.Path.GetDirectoryName(path.ToString())
                    If Not Directory.Exists(pathOnly) Then   'new day, create replacement folder
                        Try
                            Directory.CreateDirectory(pathOnly)
                            SyncLock _DebugLockObject
                                File.AppendAllText(path.ToString, builder.ToString)
                            End SyncLock
                        Catch ex2 As Exception

                        End Try
                    End If
                Catch ex2 As Exception

                End Try
            Catch
            End Try

        End If


        Select Case indent
            Case DebugIndent.IncrementAfterWrite
                Interlocked.Increment(_IndentLevel)
        End Select
        ' Level 25 is 100 spaces, and a 26th increment resets to the left margin.
        If _IndentLevel > MAX_INDENT_LEVELS Then
            Interlocked.Exchange(_IndentLevel, 0)
        End If


    End Sub

    Public Shared Sub EnterMethod()
        'Save keystrokes for basic usage
        If Not _DebugEnabled Then Return
        ' Frame 1 is the direct caller. A full stack trace is built on every call, which is why
        ' the enabled check comes first.
        Dim method As MethodBase = New StackTrace().GetFrame(1).GetMethod()
        Dim message = ENTER_PREFIX & method.ReflectedType.Name & "." & method.Name
        ' Incrementing after the write puts the enter line at the caller's level and the lines
        ' inside one level deeper. ExitMethod decrements before writing so the exit line lines up
        ' with it. Indent only changes when the mode filter lets the line through.
        Append(message, indent:=DebugIndent.IncrementAfterWrite)
    End Sub
    Public Shared Sub EnterMethod(mode As DebugMode)
        'Save keystrokes for basic usage
        If Not _DebugEnabled OrElse _DebugMode < mode Then Return
        Dim method As MethodBase = New StackTrace().GetFrame(1).GetMethod()
        Dim message = ENTER_PREFIX & method.ReflectedType.Name & "." & method.Name
        Append(message, mode, DebugIndent.IncrementAfterWrite)
    End Sub
    Public Shared Sub EnterMethod(ByRef appendMessage As String)
        'Save keystrokes for basic usage
        If Not _DebugEnabled Then Return
        Dim method As MethodBase = New StackTrace().GetFrame(1).GetMethod()
        Dim message = ENTER_PREFIX & method.ReflectedType.Name & "." & method.Name & " " & appendMessage
        Append(message, indent:=DebugIndent.IncrementAfterWrite)
    End Sub
    Public Shared Sub EnterMethod(mode As DebugMode, ByRef appendMessage As String)
        'Save keystrokes for basic usage
        If Not _DebugEnabled OrElse _DebugMode < mode Then Return
        Dim method As MethodBase = New StackTrace().GetFrame(1).GetMethod()
        Dim message = ENTER_PREFIX & method.ReflectedType.Name & "." & method.Name & " " & appendMessage
        Append(message, mode, DebugIndent.IncrementAfterWrite)
    End Sub

    Public Shared Sub ExitMethod()
        'Save keystrokes for basic usage
        If Not _DebugEnabled Then Return
        Dim method As MethodBase = New StackTrace().GetFrame(1).GetMethod()
        Dim message = EXIT_PREFIX & method.ReflectedType.Name & "." & method.Name
        Append(message, indent:=DebugIndent.DecrementBeforeWrite)
    End Sub
    Public Shared Sub ExitMethod(mode As DebugMode)
        'Save keystrokes for basic usage
        If Not _DebugEnabled OrElse _DebugMode < mode Then Return
        Dim method As MethodBase = New StackTrace().GetFrame(1).GetMethod()
        Dim message = EXIT_PREFIX & method.ReflectedType.Name & "." & method.Name
        Append(message, mode, DebugIndent.DecrementBeforeWrite)
    End Sub
    Public Shared Sub ExitMethod(ByRef appendMessage As String)
        'Save keystrokes for basic usage
        If Not _DebugEnabled Then Return
        Dim method As MethodBase = New StackTrace().GetFrame(1).GetMethod()
        Dim message = EXIT_PREFIX & method.ReflectedType.Name & "." & method.Name & " " & appendMessage
        Append(message, indent:=DebugIndent.DecrementBeforeWrite)
    End Sub
    Public Shared Sub ExitMethod(mode As DebugMode, ByRef appendMessage As String)
        'Save keystrokes for basic usage
        If Not _DebugEnabled OrElse _DebugMode < mode Then Return
        Dim method As MethodBase = New StackTrace().GetFrame(1).GetMethod()
        Dim message = EXIT_PREFIX & method.ReflectedType.Name & "." & method.Name & " " & appendMessage
        Append(message, mode, DebugIndent.DecrementBeforeWrite)
    End Sub

    ''' <summary>
    ''' Variation of EnterMethod which does not require any hardcoded parts of the method name
    ''' </summary>
    ''' <param name="memberName">Automatically provided</param>
    ''' <param name="sourcefilePath">Automatically provided</param>
    ''' <param name="sourceLineNumber">Automatically provided</param>
    ''' <remarks>
    ''' If the error is in a method containing other methods (for example in User Controls), then the error filename returned is whatever the top-level containing method is called.
    ''' ie. The only method which is "remembered" in the attribute parameters is the one created by the compiler to contain the contained method
    ''' 
    ''' ExitMethod2 method should be called in "Finally" and not before "Return" statements as it is the compiled attributes and not visual source file order which are used
    ''' to determine which method is under error
    ''' </remarks>
    Public Shared Sub EnterMethod2(Optional ByRef mode As DebugMode = DebugMode.Debug, Optional appendMessage As String = "", <CallerMemberName> Optional memberName As String = Nothing, <CallerFilePath> Optional sourcefilePath As String = Nothing, <CallerLineNumber> Optional sourceLineNumber As Integer = Nothing)
        If Not _DebugEnabled OrElse _DebugMode < mode Then Return

        Dim fileName As String = ""
        ' The caller's source file name is used in place of the type name, for example "Player.vb"
        ' gives "Player".
        If Not String.IsNullOrEmpty(sourcefilePath) Then fileName = Path.GetFileNameWithoutExtension(sourcefilePath)
        Dim message As String = ENTER_PREFIX & fileName & "." & memberName & " " & appendMessage
        Append(message, mode, DebugIndent.IncrementAfterWrite)
    End Sub

    ''' <summary>
    ''' Variation of ExitMethod which does not require any hardcoded parts of the method name
    ''' </summary>
    ''' <param name="memberName">Automatically provided</param>
    ''' <param name="sourcefilePath">Automatically provided</param>
    ''' <param name="sourceLineNumber">Automatically provided</param>
    ''' <remarks>
    ''' If the error is in a method containing other methods (for example in User Controls), then the error filename returned is whatever the top-level containing method is called.
    ''' ie. The only method which is "remembered" in the attribute parameters is the one created by the compiler to contain the contained method
    ''' 
    ''' ExitMethod2 method should be called in "Finally" and not before "Return" statements as it is the compiled attributes and not visual source file order which are used
    ''' to determine which method is under error
    ''' </remarks>
    Public Shared Function ExitMethod2(Optional ByVal mode As DebugMode = DebugMode.Debug, Optional appendMessage As String = "", <CallerMemberName> Optional memberName As String = Nothing, <CallerFilePath> Optional sourcefilePath As String = Nothing, <CallerLineNumber> Optional sourceLineNumber As Integer = Nothing) As String
        If Not _DebugEnabled OrElse _DebugMode < mode Then Return appendMessage

        Dim fileName As String = ""
        If Not String.IsNullOrEmpty(sourcefilePath) Then fileName = Path.GetFileNameWithoutExtension(sourcefilePath)
        Dim message As String = EXIT_PREFIX & fileName & "." & memberName & " " & appendMessage
        Append(message, mode, DebugIndent.DecrementBeforeWrite)
        ' appendMessage is returned unchanged whether or not anything was logged.
        Return appendMessage
    End Function

#End Region

#Region "Report Errors"
    Public Shared Function ReportError(prompt As String, Optional ex As Exception = Nothing, Optional silentMode As Boolean = False) As String
        Return ReportError(Nothing, prompt, ex, silentMode, True)
    End Function


    Public Shared Function ReportErrorTopMost(prompt As String, ex As Exception, Optional silentMode As Boolean = False, Optional ByVal reportToMetrics As Boolean = True) As String
        ' Off the UI thread the call is repeated inside the dispatcher call, because a WPF Window
        ' can only be created and used on the dispatcher thread. The caller blocks until the box
        ' is dismissed. The owner gets a handle, so the box is really owned by a topmost window,
        ' and is closed afterwards, so it does not stay among the application's windows.
        If Application.Current Is Nothing OrElse Application.Current.Dispatcher.CheckAccess Then
            Dim owner As System.Windows.Window = Nothing
            Try
                owner = New Window() With {.Topmost = True}
                Call New Interop.WindowInteropHelper(owner).EnsureHandle()
            Catch ex2 As Exception
            End Try
            Try
                Return ReportError(owner, prompt, ex, silentMode, reportToMetrics)
            Finally
                owner?.Close()
            End Try
        Else
            ' report on UI thread and return when done
            Return Application.Current.Dispatcher.Invoke(Of String)(Function() ReportErrorTopMost(prompt, ex, silentMode, reportToMetrics))
        End If
    End Function

    Public Shared Function ReportError(prompt As String, ex As Exception, silentMode As Boolean, ByVal reportToMetrics As Boolean) As String
        Return ReportError(Nothing, prompt, ex, silentMode, reportToMetrics)
    End Function

    Public Shared Function ReportError(ownerWindow As Object, prompt As String, ex As Exception, Optional silentMode As Boolean = False, Optional ByVal reportToMetrics As Boolean = True) As String
        If Not (ex Is Nothing) Then
            If reportToMetrics Then
                ' Exceptions are tracked before the silent check, so silent errors are still
                ' reported unless reportToMetrics is False.
                Metrics.TrackException(ex, prompt, Nothing, Nothing) ' Report all exceptions going through this error handling
            End If
            Dim detailedDescription As String = ex.Message

            ' This logs at the current mode, so it is never filtered out while logging is on.
            AppendException2(ex)
            Return ReportErrorInternal(ownerWindow, prompt, detailedDescription, silentMode)
        End If
        Return ReportErrorInternal(ownerWindow, prompt, "", silentMode)
    End Function

    Public Shared Function ReportError(ownerWindow As Object, prompt As String, description As String, silentMode As Boolean) As String
        Return ReportErrorInternal(ownerWindow, prompt, description, silentMode)
    End Function

    Public Shared Function ReportErrorTopMost(prompt As String, description As String, silentMode As Boolean) As String
        ' The owner gets a handle, so the box is really owned by a topmost window, and is closed
        ' afterwards, so it does not stay among the application's windows.
        Dim owner As New Windows.Window() With {.Topmost = True}
        Try
            Call New Interop.WindowInteropHelper(owner).EnsureHandle()
            Return ReportErrorInternal(owner, prompt, description, silentMode)
        Finally
            owner.Close()
        End Try
    End Function

    Public Shared Function ReportError(prompt As String, description As String, silentMode As Boolean) As String
        Return ReportErrorInternal(Nothing, prompt, description, silentMode)
    End Function

    <Obsolete("ReportError2 is deprecated, use overload of ReportError instead")>
    Public Shared Function ReportError2(prompt As String, description As String, silentMode As Boolean) As String
        Return ReportErrorInternal(Nothing, prompt, description, silentMode)
    End Function

    ''' <summary>
    ''' prompt = Short sentence ending with "."
    ''' If it does NOT end with "." then add " and the error's description was reported as:" to it as a tail
    ''' </summary>    
    ''' <remarks></remarks>
    Private Shared Function ReportErrorInternal(ownerWindow As Object, prompt As String, description As String, silentMode As Boolean) As String
        prompt = If(prompt, "")
        description = If(description, "").Trim()
        Dim message As String
        ' A prompt ending in "." becomes its own sentence. For example, "loading the playlist."
        ' gives "There was a problem loading the playlist." followed by a blank line and the
        ' quoted description. Without the dot, the description clause is joined onto the same
        ' sentence.
        If prompt.Trim().EndsWith(".") Then
            If description > "" Then
                message = String.Format("There was a problem {0}" & vbNewLine & vbNewLine & "The error's description was reported as: ""{1}""", prompt, description)
            Else
                message = "There was a problem " & prompt
            End If
        Else
            prompt = prompt.Trim
            If description > "" Then
                message = String.Format("There was a problem {0} and the error's description was reported as:" & vbNewLine &
                        "                        " & vbNewLine &
                        """{1}""", prompt, description)
            Else
                message = "There was a problem " & prompt
            End If
        End If
        ' The message is logged even in silent mode.
        Append(message)
        If Not silentMode AndAlso Not SharedConfig Is Nothing AndAlso Not SharedConfig.SuppressAllMessages Then
            Dim appName As String = ""
            Try
                ' An entry assembly of Nothing throws here. The Catch then falls back to "Playout
                ' Application".
                Dim attrs As IList = Reflection.Assembly.GetEntryAssembly.GetCustomAttributes(GetType(Reflection.AssemblyTitleAttribute), True)
                If Not attrs Is Nothing AndAlso attrs.Count > 0 Then
                    appName = TryCast(attrs(0), Reflection.AssemblyTitleAttribute).Title
                Else
                    appName = Reflection.Assembly.GetEntryAssembly.GetName.FullName
                End If
            Catch ex As Exception
                If Not Reflection.Assembly.GetEntryAssembly Is Nothing Then
                    appName = Reflection.Assembly.GetEntryAssembly.GetName.FullName
                Else
                    appName = "Playout Application"
                End If
            End Try
            Dim owner As System.Windows.Window = Nothing
            If Not ownerWindow Is Nothing Then owner = TryCast(ownerWindow, System.Windows.Window)

            ' Message boxes must be shown on the dispatcher thread. From another thread, Invoke
            ' blocks the caller until the user closes the box.
            If Application.Current Is Nothing OrElse Application.Current.Dispatcher.CheckAccess Then
                If Not owner Is Nothing Then
                    System.Windows.MessageBox.Show(owner, message, appName, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Else
                    System.Windows.MessageBox.Show(message, appName, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If
            Else
                Application.Current.Dispatcher.Invoke(Sub()
                                                          If Not owner Is Nothing Then
                                                              System.Windows.MessageBox.Show(owner, message, appName, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                          Else
                                                              System.Windows.MessageBox.Show(message, appName, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                          End If
                                                      End Sub)
            End If
        End If

        ' The composed message is returned whether or not a box was shown.
        Return message
    End Function

    Private Shared Function SanitiseFilename(filename As String, Optional replacementChar As String = "") As String
        Try
            ' Keeps whitespace, letters, digits, underscore, '.', '@' and '-'. For example,
            ' "Remote:Control/1" becomes "RemoteControl1". Nothing input throws and yields an
            ' empty string.
            Return Regex.Replace(filename, "[^\s\w\.@-]", replacementChar)
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

#End Region

#Region "StackTrace"

    Public Shared Sub StackTrace()
        If Not _DebugEnabled Then Return
        Dim message As String = (New StackTrace).ToString
        Append(message)
    End Sub

#End Region

    Public Shared Async Function CleanupAsync() As Task
        Await Task.Run(AddressOf Cleanup)
    End Function

    Public Shared Async Function CleanupAsync(maxDebugFileAge As TimeSpan) As Task
        Await Task.Run(Sub()
                           Cleanup(maxDebugFileAge)
                       End Sub)
    End Function

    ''' <summary>
    ''' Callers cannot await this. It returns before the report is made, and any message box is
    ''' marshalled through the dispatcher when one exists.
    ''' </summary>
    Public Shared Async Sub ReportErrorAsync(prompt As String, Optional ex As Exception = Nothing, Optional silentMode As Boolean = False)
        Await Task.Run(Sub()
                           ReportError(Nothing, prompt, ex, silentMode, True)
                       End Sub)
    End Sub

    ''' <summary>
    ''' Turns async debug logging on or off: when on, log entries are queued in memory and flushed
    ''' periodically to disk by a background timer.
    ''' </summary>
    Public Shared Sub SetAsynchronousWriteMode(enabled As Boolean, Optional flushInterval As TimeSpan? = Nothing)
        ' Turning async mode off stops the timer but leaves queued entries in place until
        ' FlushQueuedLogs or FlushAsyncLogs runs.
        _AsynchronousWriteMode = enabled
        ' configure flush interval by value if provided
        If flushInterval.HasValue Then
            ' Zero or negative intervals are ignored and the previous interval (250 ms by default)
            ' is kept.
            If flushInterval.Value > TimeSpan.Zero Then _FlushInterval = flushInterval.Value
        End If

        If enabled Then
            ' ensure a background Timer exists
            EnsureFlushTimerCreated()
        Else
            Try
                SyncLock _DebugLockObject
                    If _FlushTimer IsNot Nothing Then _FlushTimer.Stop()
                End SyncLock
            Catch ex As Exception
                ' never block the calling thread with logging errors
            End Try
        End If
    End Sub

    Private Shared Sub EnsureFlushTimerCreated()
        ' The unlocked check is the fast path. It is repeated under the lock so two threads cannot
        ' both create a timer.
        If _FlushTimer IsNot Nothing Then Return

        SyncLock _DebugLockObject
            If _FlushTimer Is Nothing Then
                Dim targetIntervalMs As Double = Math.Max(1.0, _FlushInterval.TotalMilliseconds)
                _FlushTimer = New Timers.Timer(targetIntervalMs)
                ' The timer is one-shot and is created stopped. Each Elapsed fires once and only
                ' runs again when Append or the reschedule below starts it.
                _FlushTimer.AutoReset = False
                AddHandler _FlushTimer.Elapsed, AddressOf OnFlushTimerElapsed
            End If
        End SyncLock
    End Sub
    Private Shared Sub OnFlushTimerElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' protect against re-entrancy if the flush takes longer than the interval
        If Interlocked.Exchange(_IsFlushing, 1) = 1 Then Return
        Try
            FlushQueuedLogs()
            ' reschedule if more entries arrived while flushing (keeps near-empty queue without spinning)
            If Not _LogQueue.IsEmpty Then
                Try
                    SyncLock _DebugLockObject
                        If _FlushTimer IsNot Nothing Then
                            ' refresh interval in case _FlushInterval changed while we were flushing
                            _FlushTimer.Interval = Math.Max(1.0, _FlushInterval.TotalMilliseconds)
                            ' ensure fresh countdown aligned with latest items
                            _FlushTimer.Stop()
                            _FlushTimer.Start()
                        End If
                    End SyncLock
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception
        Finally
            Interlocked.Exchange(_IsFlushing, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Process all queued entries immediately (writes them out, append to files).
    ''' It's safe to call multiple times: each call flushes whatever is in the queue.
    ''' </summary>
    Public Shared Sub FlushQueuedLogs()
        ' take the snapshot of the flush to per-file buckets
        If _LogQueue IsNot Nothing Then
            ' Entries are grouped per file, with paths compared case-insensitively, so each file
            ' gets one append per flush. Lines keep their queue order.
            Dim groups As New Dictionary(Of String, StringBuilder)(StringComparer.InvariantCultureIgnoreCase)
            Dim item As DebugEntryStruct = Nothing
            While _LogQueue.TryDequeue(item)
                ' fetch or create a bucket for this file
                Dim builderForPath As StringBuilder = Nothing
                If Not groups.TryGetValue(item.Filename, builderForPath) Then
                    builderForPath = New StringBuilder(4096)
                    groups(item.Filename) = builderForPath
                End If
                builderForPath.Append(item.Message)
            End While

            ' write each file's entries
            For Each kvp As KeyValuePair(Of String, StringBuilder) In groups
                Try
                    SyncLock _DebugLockObject
                        ' This is the same lock the synchronous path uses, so async and sync
                        ' writes from this process never append to one file at the same time.
                        File.AppendAllText(kvp.Key, kvp.Value.ToString)
                    End SyncLock
                Catch ex As DirectoryNotFoundException
                    Try
                        Dim pathOnly As String = IO.Path.GetDirectoryName(kvp.Key)
                        If Not Directory.Exists(pathOnly) Then  ' new day, create replacement folder
                            Directory.CreateDirectory(pathOnly)
                        End If
                        SyncLock _DebugLockObject
                            File.AppendAllText(kvp.Key, kvp.Value.ToString)
                        End SyncLock
                    Catch ex2 As Exception
                    End Try

                Catch
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stops the periodic flush timer and flush everything one final time.
    ''' Safe to call during apps shutdown (eg., window.close or app.exit).
    ''' </summary>
    Public Shared Sub FlushAsyncLogs()
        ' stop the timer quickly (do not hold a lock across the flush to avoid contention)
        Try
            SyncLock _DebugLockObject
                ' If async mode is still on, a later Append re-arms the timer after this final
                ' flush.
                If _FlushTimer IsNot Nothing Then _FlushTimer.Stop()
            End SyncLock
        Catch ex As Exception
        End Try

        FlushQueuedLogs()
    End Sub

End Class
