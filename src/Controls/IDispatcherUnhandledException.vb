Imports System.Windows.Threading

''' <summary>A page that wants to handle an unhandled UI-thread exception before the application logs it.</summary>
Public Interface IDispatcherUnhandledException
    Sub DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs)
End Interface
