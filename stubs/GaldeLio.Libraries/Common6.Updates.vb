' Stand-in for the update settings of the maker's GaldeLio.Common6 library (not available here):
' only the members the project uses. The feed address is built from AppCastServerUrl, which is
' empty unless the settings file names an update server; with no feed no update is ever found.

Namespace GaldeLio.Common6.Updates

    ''' <summary>
    ''' Ordered by how often a launch checks: None never, Startup once, OnLaunch once and then daily.
    ''' </summary>
    Public Enum CheckFrequencyEnum
        None = 0
        Startup = 1
        OnLaunch = 2
    End Enum

    ''' <summary>
    ''' Serialised with Newtonsoft.Json; every default is the type's default value, so a saved
    ''' value that is left out as default reads back the same.
    ''' </summary>
    Public Class UpdatesSettings
        Public Property IsEnabled As Boolean
        Public Property CheckFrequency As CheckFrequencyEnum
        Public Property IncludeAlpha As Boolean
        Public Property IncludeBeta As Boolean
        Public Property AppCastServerUrl As String

        ''' <summary>
        ''' The feed for the widest track the flags allow, for example
        ''' "{server}/{appGuid}/beta.xml"; "" when no server is set.
        ''' </summary>
        Public Function GetAppCastUrl(appGuid As Guid) As String
            If String.IsNullOrWhiteSpace(AppCastServerUrl) Then Return ""
            Dim track As String = If(IncludeAlpha, "alpha", If(IncludeBeta, "beta", "release"))
            Return $"{AppCastServerUrl.TrimEnd("/"c)}/{appGuid:D}/{track}.xml"
        End Function

        Public Function GetCheckFrequencyInterval() As TimeSpan
            Return TimeSpan.FromDays(1)
        End Function
    End Class

    Public Class UpdateSettings
        Public Shared ReadOnly MyriadPlayoutRemote6AppGuid As New Guid("5b0f3c1e-8d2a-4f61-9a47-2c6e1d9b7a30")
    End Class

    Public Class NetSparkleHelper
        Public Enum CheckTrackResultEnum
            [Error]
            Stable
            Beta
            Alpha
        End Enum

        ''' <summary>
        ''' Finds the running version among the feed's items and gives the track it was published on;
        ''' Error when the feed can't be read or does not list this version.
        ''' </summary>
        Public Shared Async Function CheckForCurrentVersionTrackInAppCast(version As Version, updater As NetSparkleUpdater.SparkleUpdater) As Task(Of CheckTrackResultEnum)
            Dim items = Await updater.GetAppCastItemsAsync()
            Dim current = items?.FirstOrDefault(Function(i) SameVersion(i.Version, version))
            If current Is Nothing Then Return CheckTrackResultEnum.Error
            Select Case If(current.Channel, "").ToLowerInvariant()
                Case "alpha" : Return CheckTrackResultEnum.Alpha
                Case "beta" : Return CheckTrackResultEnum.Beta
                Case Else : Return CheckTrackResultEnum.Stable
            End Select
        End Function

        ''' <summary>
        ''' Missing parts count as zero, so "1.2" matches 1.2.0.0.
        ''' </summary>
        Private Shared Function SameVersion(text As String, version As Version) As Boolean
            Dim parsed As Version = Nothing
            If Not System.Version.TryParse(text, parsed) Then Return False
            Return parsed.Major = version.Major AndAlso parsed.Minor = version.Minor AndAlso
                Math.Max(parsed.Build, 0) = Math.Max(version.Build, 0) AndAlso Math.Max(parsed.Revision, 0) = Math.Max(version.Revision, 0)
        End Function
    End Class

End Namespace
