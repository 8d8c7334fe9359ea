Imports System.Windows.Threading

''' <summary>
''' Holds the dispatcher of the thread that creates it (the add-in's UI thread), so that work
''' started elsewhere can be run on that thread through Dispatcher.Invoke.
''' </summary>
Public Class DispatcherHost
  Inherits DispatcherObject
End Class
