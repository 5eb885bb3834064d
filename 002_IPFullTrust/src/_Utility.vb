' Helpers for the macro host: StopDebugging aborts the current thread, and ReleaseObject releases
' a COM wrapper, ignoring any failure.
Imports EnvDTE
Imports System.ComponentModel.Design
Imports System.Threading
Imports System.Runtime.InteropServices
Public Module _Utility
    Public Sub StopDebugging()
        Thread.CurrentThread.Abort()
    End Sub

    Private Sub ReleaseIfComObject(ByVal o As Object)
        If Marshal.IsComObject(o) Then Marshal.ReleaseComObject(o)
    End Sub

    Public Sub ReleaseObject(ByVal o As Object)
        Try
            ReleaseIfComObject(o)
        Catch
        End Try
    End Sub

End Module
