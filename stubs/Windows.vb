' Stand-in for the Windows platform's dispatcher, app model and shutdown (UWP), which this machine doesn't have.
Imports System.Collections.Concurrent

Namespace Windows.UI.Core

    Public Enum CoreDispatcherPriority
        Normal = 0
    End Enum

    ''' <summary>
    ''' The UI thread's work queue: RunAsync and the timers queue work, Run does it in order.
    ''' </summary>
    Public Class CoreDispatcher
        Friend Shared ReadOnly Main As New CoreDispatcher
        Private ReadOnly c_queue As New BlockingCollection(Of Action)

        Public Function RunAsync(priority As CoreDispatcherPriority, agileCallback As Action) As Task
            Dim done As New TaskCompletionSource
            Post(Sub()
                     agileCallback()
                     done.SetResult()
                 End Sub)
            Return done.Task
        End Function

        Friend Sub Post(work As Action)
            c_queue.Add(work)
        End Sub

        Friend Sub Run()
            For Each work In c_queue.GetConsumingEnumerable
                work()
            Next
        End Sub
    End Class

End Namespace

Namespace Windows.ApplicationModel

    Public Class SuspendingEventArgs
        Public ReadOnly Property SuspendingOperation As New SuspendingOperation
    End Class

    Public Class SuspendingOperation
        Public Function GetDeferral() As SuspendingDeferral
            Return New SuspendingDeferral
        End Function
    End Class

    Public Class SuspendingDeferral
        Public Sub Complete()
        End Sub
    End Class

End Namespace

Namespace Windows.ApplicationModel.Activation

    Public Enum ApplicationExecutionState
        NotRunning = 0
        Terminated = 3
    End Enum

    Public Class LaunchActivatedEventArgs
        Public ReadOnly Property PreviousExecutionState As ApplicationExecutionState
        Public ReadOnly Property PrelaunchActivated As Boolean
        Public ReadOnly Property Arguments As String = ""
    End Class

End Namespace

Namespace Windows.System

    Public Enum ShutdownKind
        Restart = 1
    End Enum

    Public Class ShutdownManager
        ''' <summary>
        ''' There is no device to restart here: says so and ends the program.
        ''' </summary>
        Public Shared Sub BeginShutdown(shutdownKind As ShutdownKind, timeout As TimeSpan)
            Console.WriteLine("The device restarts (" & shutdownKind.ToString & ")")
            Environment.Exit(0)
        End Sub
    End Class

End Namespace
