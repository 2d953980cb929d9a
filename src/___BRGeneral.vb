Imports System.IO

''' <summary>
''' General application helpers shared across projects, beside ___BRDebug.
''' </summary>
Friend Class ___BRGeneral

    ''' <summary>
    ''' The assembly title, or the product name when the title is empty.
    ''' </summary>
    Public Shared Function GetApplicationTitle() As String
        If My.Application.Info.Title > "" Then Return My.Application.Info.Title
        Return My.Application.Info.ProductName
    End Function

    ''' <summary>
    ''' False for an empty path, or one that cannot be checked.
    ''' </summary>
    Public Shared Function CheckFileExists(filespec As String) As Boolean
        If String.IsNullOrWhiteSpace(filespec) Then Return False
        Try
            Return File.Exists(filespec)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when another process runs this same program, found by process name and executable
    ''' path. With showMessage the user is told before the caller exits.
    ''' </summary>
    Public Shared Function IsApplicationAlreadyRunning(showMessage As Boolean) As Boolean
        Using current As Process = Process.GetCurrentProcess()
            Dim exePath As String = current.MainModule.FileName
            For Each other As Process In Process.GetProcessesByName(current.ProcessName)
                Using other
                    Try
                        If other.Id <> current.Id AndAlso String.Equals(other.MainModule.FileName, exePath, StringComparison.OrdinalIgnoreCase) Then
                            If showMessage Then
                                MessageBox.Show($"{GetApplicationTitle()} is already running.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
                            End If
                            Return True
                        End If
                    Catch ex As Exception
                        ' A process that has ended or cannot be read is not this program.
                    End Try
                End Using
            Next
        End Using
        Return False
    End Function

End Class
