' KHCaseDocs.DispatcherHost: a WPF dispatcher on its own STA thread, so that an add-in can show WPF windows from the Office host.
Imports System.Threading
Imports System.Windows.Threading

Public Class DispatcherHost
    Private ReadOnly moThread As Thread
    Private moDispatcher As Dispatcher

    Public Sub New()
        Using oReady As New ManualResetEventSlim(False)
            moThread = New Thread(Sub()
                                      moDispatcher = Dispatcher.CurrentDispatcher
                                      oReady.Set()
                                      Dispatcher.Run()
                                  End Sub)
            moThread.SetApartmentState(ApartmentState.STA)
            moThread.IsBackground = True
            moThread.Name = "KHCaseDocs.DispatcherHost"
            moThread.Start()
            oReady.Wait()
        End Using
    End Sub

    Public ReadOnly Property Dispatcher As Dispatcher
        Get
            Return moDispatcher
        End Get
    End Property
End Class
