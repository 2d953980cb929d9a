' Stand-in for the maker's GaldeLio.Common6 library (not available here): only the members the
' project uses. Debug configuration, registry reading, result types and collection helpers work
' for real; usage metrics are a plain stand-in that records nothing and sends nothing.
Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports Microsoft.Win32

Namespace GaldeLio.Common6

    ''' <summary>
    ''' Ordered: a message is written when its mode is not above the current mode.
    ''' </summary>
    Public Enum DebugMode
        Off = 0
        Information = 1
        Debug = 2
        [Default] = Debug
        [Event] = 3
        [Function] = 4
        DebugMax = 5
        LogAllMessagesToDebugFile = DebugMax
    End Enum

    Public Enum DebugIndent
        NoIndent = 0
        None = NoIndent
        IncrementAfterWrite
        DecrementBeforeWrite
        ResetIndentLevel
    End Enum

    Public Class DebugConfig
        Public Property ForceDebugMode As DebugMode?
        Public Property LogToConsole As Boolean
        Public Property CommandLineArgs As List(Of String)
        Public Property DebugFilesPath As String
        Public Property AsynchronousWriteMode As Boolean
        Public Property AppDebugFilesSubDirectory As String
        Public Property CustomFilePart As String
        Public Property SuppressAllMessages As Boolean

        Public Sub New()
        End Sub

        Public Sub New(customFilePart As String, commandLineArgs As List(Of String), forceDebugMode As DebugMode?, debugFilesPath As String)
            Me.CustomFilePart = customFilePart
            Me.CommandLineArgs = commandLineArgs
            Me.ForceDebugMode = forceDebugMode
            Me.DebugFilesPath = debugFilesPath
        End Sub
    End Class

    Public Class CommonShared
        ''' <summary>
        ''' This stand-in writes no debug log of its own, so the configuration is not kept.
        ''' </summary>
        Public Shared Sub SetDebugMode(config As DebugConfig)
        End Sub
    End Class

    Public Class CommonMethods
        ''' <summary>
        ''' Culture code that overrides the machine's culture for the application's formatting.
        ''' </summary>
        Public Shared Property CommonDefaultCultureCodeOverride As String
    End Class

    Public Class SharedSettings
        Public Shared ReadOnly SharedHkcuRegistryKeyBase As String = "SOFTWARE\GaldeLio\Profiles\(Shared)"
    End Class

    Public Class Profiles
        ''' <summary>
        ''' True when more than one profile folder exists.
        ''' </summary>
        Public Shared ReadOnly Property IsMultiProfilesEnabled As Boolean
            Get
                Return GetProfileNames().Count > 1
            End Get
        End Property

        ''' <summary>
        ''' The names of the folders in the one where GetMyriadLocalFilesDirectory keeps each profile.
        ''' </summary>
        Friend Shared Function GetProfileNames() As List(Of String)
            Dim profilesFolder = IO.Path.GetDirectoryName(MyriadMediaEngineCore6.MediaEngCoreShared.GetMyriadLocalFilesDirectory("Profile1", MyriadMediaEngineCore6.MediaEngCoreShared.MyriadVersionEnum.Myriad6))
            If Not IO.Directory.Exists(profilesFolder) Then Return New List(Of String)
            Return IO.Directory.GetDirectories(profilesFolder).Select(Function(folder) IO.Path.GetFileName(folder)).ToList()
        End Function
    End Class

    Public Class BRRegistry
        Public Enum HiveConstants
            HKEY_CURRENT_USER
            HKEY_LOCAL_MACHINE
        End Enum

        Public Enum RegistryOnOffDefaultEnum
            Off = 0
            [On] = 1
            SystemDefault = 2
        End Enum

        ''' <summary>
        ''' Reads a DWORD value; a missing key or value, or one that is not a number, gives defaultValue.
        ''' </summary>
        Public Shared Function ReadDWord(hive As HiveConstants, subKey As String, valueName As String, defaultValue As Integer) As Integer
            Dim root As RegistryKey = If(hive = HiveConstants.HKEY_LOCAL_MACHINE, Registry.LocalMachine, Registry.CurrentUser)
            Try
                Using key As RegistryKey = root.OpenSubKey(subKey, False)
                    If key Is Nothing Then Return defaultValue
                    Return Convert.ToInt32(key.GetValue(valueName, defaultValue))
                End Using
            Catch ex As Exception
                Return defaultValue
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Runs work on the application's UI thread, or at once where there is no UI dispatcher.
    ''' </summary>
    Public Class DispatchService
        Public Shared Sub Invoke(action As Action)
            Dim dispatcher = System.Windows.Application.Current?.Dispatcher
            If dispatcher Is Nothing OrElse dispatcher.CheckAccess() Then
                action()
            Else
                dispatcher.Invoke(action)
            End If
        End Sub

        Public Shared Function InvokeAsync(action As Action) As Task
            Dim dispatcher = System.Windows.Application.Current?.Dispatcher
            If dispatcher Is Nothing Then
                action()
                Return Task.CompletedTask
            End If
            Return dispatcher.InvokeAsync(action).Task
        End Function
    End Class

    Public Class ObjectResult(Of T)
        Public ReadOnly Property Result As T

        Public Sub New(result As T)
            Me.Result = result
        End Sub
    End Class

    Public Class BooleanResult
        Inherits ObjectResult(Of Boolean)

        Public Sub New(result As Boolean)
            MyBase.New(result)
        End Sub
    End Class

    Public Module CollectionExtensions
        <Extension>
        Public Sub AddRange(Of T)(collection As ObservableCollection(Of T), items As IEnumerable(Of T))
            For Each item In items
                collection.Add(item)
            Next
        End Sub
    End Module

    Public Enum CheckStringTypeEnum
        Numbers
        AlphaNumeric
        UCaseAlphabet
        AlphabetAndSpace
        NumbersAndSpace
    End Enum

    Public Enum DateFormatEnum
        dfDDMMYYYYHHMMSS
        dfYYYYMMDD
        dfYYYYMMDDHHMMSS
        dfYYYYMMDDHHMMSSFFF
        dfHHMMSS
        dfYYYYMMDDHHMM
        dfHHMM
    End Enum

    ''' <summary>
    ''' Usage metrics (a plain stand-in): nothing is recorded or sent anywhere.
    ''' </summary>
    Public Class Metrics
        Public Sub New(application As Object, enabled As Boolean)
        End Sub

        Public Sub InitializeApplication(parameters As InitMetricsParams)
        End Sub

        Public Sub ApplicationStartupFinished()
        End Sub

        Public Sub TrackEvent(name As String, Optional properties As Dictionary(Of String, String) = Nothing, Optional metrics As Dictionary(Of String, Double) = Nothing)
        End Sub

        Public Shared Sub SetRaygunUserId(userId As String)
        End Sub

        Public Shared Sub TrackException(ex As Exception, prompt As String, properties As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        End Sub

        ''' <summary>
        ''' Turns {name1, value1, name2, value2, ...} into a dictionary; a last name without a value is
        ''' left out.
        ''' </summary>
        Public Shared Function GetPropertiesFromPairsArray(pairs As String()) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            For i As Integer = 0 To pairs.Length - 2 Step 2
                result(pairs(i)) = pairs(i + 1)
            Next
            Return result
        End Function

        Public Class InitMetricsParams
            Public Sub New(connectionString As String, raygunApiKey As String, enabled As Boolean)
            End Sub
        End Class

        Public Class WindowWatcher
            Public Sub New(owner As Object)
            End Sub

            Public Sub TrackEvent(name As String, Optional properties As Dictionary(Of String, String) = Nothing, Optional metrics As Dictionary(Of String, Double) = Nothing)
            End Sub

            Public Sub UserClickedOk()
            End Sub

            Public Sub UserClickedCancel()
            End Sub
        End Class
    End Class

End Namespace

Namespace GaldeLio.Common6.Cryptography

    ''' <summary>
    ''' AES-256 in CBC mode; the key comes from the password and salt, the text is UTF-8 and the
    ''' cipher text Base64.
    ''' </summary>
    Public Class CryptoAES
        Private Const KEY_ITERATIONS As Integer = 1000

        Public Shared Function Encrypt(plainText As String, password As String, salt As String, iv As String) As String
            Using aes = CreateAes(password, salt, iv), encryptor = aes.CreateEncryptor()
                Dim plainBytes = Text.Encoding.UTF8.GetBytes(If(plainText, ""))
                Return Convert.ToBase64String(encryptor.TransformFinalBlock(plainBytes, 0, plainBytes.Length))
            End Using
        End Function

        Public Shared Function Decrypt(cipherText As String, password As String, salt As String, iv As String) As String
            If String.IsNullOrEmpty(cipherText) Then Return ""
            Using aes = CreateAes(password, salt, iv), decryptor = aes.CreateDecryptor()
                Dim cipherBytes = Convert.FromBase64String(cipherText)
                Return Text.Encoding.UTF8.GetString(decryptor.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length))
            End Using
        End Function

        Private Shared Function CreateAes(password As String, salt As String, iv As String) As Security.Cryptography.Aes
            Dim aes = Security.Cryptography.Aes.Create()
            Using keyBytes As New Security.Cryptography.Rfc2898DeriveBytes(password, Text.Encoding.UTF8.GetBytes(salt), KEY_ITERATIONS)
                aes.Key = keyBytes.GetBytes(32)
            End Using
            aes.IV = Text.Encoding.UTF8.GetBytes(iv)
            aes.Mode = Security.Cryptography.CipherMode.CBC
            aes.Padding = Security.Cryptography.PaddingMode.PKCS7
            Return aes
        End Function
    End Class

End Namespace

Namespace GaldeLio.Directory6
    Public Class DirectoryShared
        ''' <summary>
        ''' This stand-in writes no debug log of its own, so the configuration is not kept.
        ''' </summary>
        Public Shared Sub SetDebugMode(config As Common6.DebugConfig)
        End Sub
    End Class
End Namespace

Namespace GaldeLio.Localisation
    ''' <summary>
    ''' Marks a class whose text is not to be translated.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class NotLocalizableAttribute
        Inherits Attribute
    End Class
End Namespace

Namespace GaldeLio.Localisation.My.Resources
    Public Class GeneralResources
        Public Shared ReadOnly Property CheckingTheUpdatesServerForAnyUpdatesForValueText As String = "checking the updates server for any updates for {0}"
        Public Shared ReadOnly Property UnknownText As String = "Unknown"
        Public Shared ReadOnly Property CreatingTheFileLocationValueErrorText As String = "creating the file location {0}"
        Public Shared ReadOnly Property ReadingSettingsFromFilenameErrorText As String = "reading settings from {0}"
        Public Shared ReadOnly Property SavingSettingsToFilenameErrorText As String = "saving settings to {0}"
    End Class
End Namespace
