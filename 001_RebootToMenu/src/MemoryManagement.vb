' Runs a background thread that forces a full garbage collection every 15 seconds and then trims
' the process working set through EmptyWorkingSet. The field i is the loop flag. The constructor
' sets it to 0 before starting the thread. abort sets it to 1, aborts the thread and pumps
' messages until the thread has ended.
Imports System.Threading

Public Class MemoryManagement

    Public i As Integer = 1
    Private thr As Thread

    Public Declare Function EmptyWorkingSet Lib "psapi.dll" (ByVal hwProc As IntPtr) As Integer

    Sub New()
        i = 0
        thr = New Thread(AddressOf main_loop)
        thr.IsBackground = True
        thr.Name = "IAPMemoryManagement"
        thr.Start()
    End Sub

    Sub abort()
        i = 1
        thr.Abort()
        While thr.IsAlive
            Application.DoEvents()
            Thread.Sleep(50)
        End While
    End Sub

    Sub clean()
        GC.GetTotalMemory(True)
        GC.Collect()
        ' Mono has no full-GC notifications: these two throw NotImplementedException there.
        Try
            GC.WaitForFullGCComplete()
        Catch ex As NotImplementedException
        End Try
        GC.WaitForPendingFinalizers()
        Try
            GC.WaitForFullGCApproach()
        Catch ex As NotImplementedException
        End Try
        EmptyWorkingSet(Process.GetCurrentProcess().Handle)
    End Sub

    Private Sub main_loop()
        While (i = 0)
            Threading.Thread.Sleep(15000)
            clean()
        End While
    End Sub

End Class
