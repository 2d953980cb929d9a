' Stand-in for the maker's GaldeLio.AudioMonitorCore6 library (not available here): only the
' members the project uses. The settings keep their source and round-trip through XML for real,
' and the settings dialog is a plain one built in code; there are no audio level devices here, so a
' monitor never starts.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml.Linq

Namespace GaldeLio.AudioMonitorCore6

    Public Class AudioMonitorShared
        ''' <summary>
        ''' This stand-in writes no debug log of its own, so the configuration is not kept.
        ''' </summary>
        Public Shared Sub SetDebugMode(config As Common6.DebugConfig)
        End Sub
    End Class

    Public Class AudioMonitorSource
        Public Enum SourceTypeEnum
            LineIn
            RemoteTCP
            RemoteWDM
        End Enum

        Public Property SourceType As SourceTypeEnum = SourceTypeEnum.LineIn
    End Class

    Public Class AudioMonitorSettings
        Public Shared ReadOnly XmlNamespace As XNamespace = "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings"

        Public Property Source As New AudioMonitorSource

        Public Function GetXml(includeDefaults As Boolean) As XElement
            Return New XElement(XmlNamespace + "audioMonitorSettings",
                                New XElement(XmlNamespace + "sourceType", Source.SourceType.ToString()))
        End Function

        ''' <summary>
        ''' Nothing, or a source type that is not known, leaves the settings as they are.
        ''' </summary>
        Public Sub SetXml(xml As XElement)
            Dim sourceType As AudioMonitorSource.SourceTypeEnum
            If [Enum].TryParse(xml?.Element(XmlNamespace + "sourceType")?.Value, sourceType) Then
                Source.SourceType = sourceType
            End If
        End Sub
    End Class

    Public Class AudioMonitorMethods
        ''' <summary>
        ''' A dialog with the settings' source type, which can be changed only when allowSourceChange
        ''' and not readOnlyMode. OK answers the settings XML, Cancel Nothing.
        ''' </summary>
        Public Shared Function ShowSettings(owner As Window, settingsXml As XElement, allowSourceChange As Boolean, readOnlyMode As Boolean) As XElement
            Dim settings As New AudioMonitorSettings
            settings.SetXml(settingsXml)
            Dim sourceTypeBox As New ComboBox With {.ItemsSource = [Enum].GetValues(GetType(AudioMonitorSource.SourceTypeEnum)), .SelectedItem = settings.Source.SourceType,
                                                    .IsEnabled = allowSourceChange AndAlso Not readOnlyMode, .MinWidth = 200}
            Dim content As New StackPanel
            content.Children.Add(New TextBlock With {.Text = "Source type"})
            content.Children.Add(sourceTypeBox)
            If Not Common6.UI.StandInDialog.ShowDialog("VU Settings", content, owner) Then Return Nothing
            settings.Source.SourceType = CType(sourceTypeBox.SelectedItem, AudioMonitorSource.SourceTypeEnum)
            Return settings.GetXml(True)
        End Function
    End Class

    Public MustInherit Class AudioMonitorBase
        Protected Sub New(settings As AudioMonitorSettings)
        End Sub

        ''' <summary>
        ''' False: no audio device is available to this stand-in.
        ''' </summary>
        Public Function StartupAsync() As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

        Public Sub Shutdown()
        End Sub
    End Class

    Public Class AudioMonitorLineIn
        Inherits AudioMonitorBase

        Public Sub New(settings As AudioMonitorSettings)
            MyBase.New(settings)
        End Sub
    End Class

    Public Class AudioMonitorRemoteTCP
        Inherits AudioMonitorBase

        Public Sub New(settings As AudioMonitorSettings)
            MyBase.New(settings)
        End Sub
    End Class

    Public Class AudioMonitorViewModel
        Public ReadOnly Property AudioMonitor As AudioMonitorBase

        Public Sub New(monitor As AudioMonitorBase)
            AudioMonitor = monitor
        End Sub
    End Class

End Namespace
