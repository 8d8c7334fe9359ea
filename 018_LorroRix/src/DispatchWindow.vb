Imports System.Threading
Imports System.Windows.Threading

''' <summary>
''' Runs a WPF dispatcher on its own STA thread and hands it back through the constructor's ByRef
''' argument, so that background work can Invoke status updates of the WPF windows on it.
''' </summary>
Public Class DispatchWindow
  Private ReadOnly moThread As Thread

  Public Sub New(ByRef oDispatcher As Dispatcher)
    Dim oStarted As Dispatcher = Nothing
    Using oReady As New ManualResetEventSlim(False)
      moThread = New Thread(Sub()
                              oStarted = Dispatcher.CurrentDispatcher
                              oReady.Set()
                              Dispatcher.Run()
                            End Sub)
      moThread.SetApartmentState(ApartmentState.STA)
      moThread.IsBackground = True
      moThread.Name = "LorroRix.DispatchWindow"
      moThread.Start()
      oReady.Wait()
    End Using
    oDispatcher = oStarted
  End Sub
End Class
