Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' Runs code whose async continuations go to the thread pool instead of xunit's context. Under Mono,
''' TCPConnection reports the read that StopConnection aborts through ___BRDebug.ReportError, whose
''' WPF types cannot load here (on Windows that report is silent). Only that load failure is let
''' through; any other exception is kept in Failures for the test to check.
''' </summary>
Friend NotInheritable Class WpfFreeContext
    Inherits SynchronizationContext

    Public ReadOnly Failures As New ConcurrentQueue(Of Exception)

    Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
        ThreadPool.QueueUserWorkItem(Sub()
                                         SetSynchronizationContext(Me)
                                         Try
                                             d(state)
                                         Catch ex As Exception When Not ex.Message.Contains("PresentationFramework")
                                             Failures.Enqueue(ex)
                                         Catch
                                         End Try
                                     End Sub)
    End Sub

    Public Sub Run(action As Action)
        Dim previous = Current
        SetSynchronizationContext(Me)
        Try
            action()
        Finally
            SetSynchronizationContext(previous)
        End Try
    End Sub
End Class
