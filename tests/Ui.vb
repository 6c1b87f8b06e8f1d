Imports System.Collections.Concurrent
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms

''' <summary>Runs Windows Forms work on one long-lived STA thread, as a program's UI thread would.</summary>
Public Module Ui
    ''' <summary>
    ''' Holds the actions queued by Run, which the single worker thread consumes in order.
    ''' </summary>
    Private ReadOnly Work As New BlockingCollection(Of Action)
    Private ReadOnly Worker As Thread = StartWorker()

    Private Function StartWorker() As Thread
        Dim t As New Thread(Sub()
                                ' The loop blocks waiting for work for the life of the process,
                                ' and the thread's background status keeps it from holding the
                                ' process open.
                                For Each a As Action In Work.GetConsumingEnumerable()
                                    a()
                                Next
                            End Sub) With {.IsBackground = True}
        ' Windows Forms needs a single-threaded apartment.
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Return t
    End Function

    ''' <summary>
    ''' Blocks the caller until the action and its pending messages finish. An action that calls Run
    ''' itself would wait forever, because the only worker is busy.
    ''' </summary>
    Public Sub Run(action As Action)
        Dim failure As ExceptionDispatchInfo = Nothing
        Using done As New ManualResetEventSlim
            Work.Add(Sub()
                         Try
                             action()
                             Application.DoEvents()
                         Catch ex As Exception
                             failure = ExceptionDispatchInfo.Capture(ex)
                         Finally
                             done.Set()
                         End Try
                     End Sub)
            done.Wait()
        End Using
        ' Rethrows on the caller's thread and keeps the worker's stack trace.
        If failure IsNot Nothing Then failure.Throw()
    End Sub

    ''' <summary>Calls a form's private handler, as its event would.</summary>
    Public Sub Raise(target As Object, handler As String)
        ' The handler must be a private instance method that takes sender and event arguments;
        ' both are passed Nothing.
        target.GetType().GetMethod(handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(target, {Nothing, Nothing})
    End Sub
End Module
