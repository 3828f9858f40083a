Imports System.Runtime.InteropServices

''' <summary>
''' 此類別提供釋放伺服器系統記憶體的功能。
''' </summary>
''' <remarks>當 ASP.NET 執行本機 COM 物件時，即使是在跳出工作執行緒後，記憶體仍然無法釋放。而 Winows NT/Windows 2000 提供一個函式 SetProcessWorkingSetSize 釋放伺服器記憶體。</remarks>
<Guid("E36E7335-1CE4-40a5-AC1B-86AAD1391F37")> _
<ProgId("CodeLibWeb.MemoryManagement")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class MemoryManager
    Private Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal process As IntPtr, ByVal minimumWorkingSetSize As IntPtr, ByVal maximumWorkingSetSize As IntPtr) As Integer

    ''' <summary>
    ''' 釋放記憶體：呼叫 GC 回收記憶體並調用 API 釋放內存
    ''' </summary>
    Public Shared Sub TrimWorkingSet()
        ' The collection runs first so that memory it reclaims is not kept in the working set
        ' being trimmed.
        System.GC.Collect()
        ' only for windows nt / windows 2000
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            ' Passing -1 for both sizes removes as many pages as possible from the working set.
            ' Those pages come back on next access, so allocations are not reduced.
            SetProcessWorkingSetSize(Process.GetCurrentProcess.Handle, New IntPtr(-1), New IntPtr(-1))
        End If
    End Sub

End Class
