' Stand-in for the Windows API calls of urlmon, kernel32 and user32, which don't exist here:
' downloads go through WebClient, paths have no short form, and window longs are kept per handle.
Imports System.Collections.Generic
Imports System.Text

Namespace CodeLib.Win32

    Public Class WindowsAPI

        Private Shared ReadOnly _windowLongs As New Dictionary(Of String, Integer)

        ''' <summary>Downloads an http, https or file URL (or a local path) to szFileName; 0 on
        ''' success, else INET_E_DOWNLOAD_FAILURE, leaving no file behind.</summary>
        Public Shared Function URLDownloadToFile(ByVal pCaller As Integer, ByVal szURL As String, ByVal szFileName As String, ByVal dwReserved As Integer, ByVal lpfnCB As Integer) As Integer
            Try
                IO.File.WriteAllBytes(szFileName, Fetch(szURL))
                Return 0
            Catch ex As Exception
                Try
                    IO.File.Delete(szFileName)
                Catch
                End Try
                Return &H800C0008
            End Try
        End Function

        ''' <summary>The bytes at an http, https or file URL, for every stand-in that downloads.</summary>
        Friend Shared Function Fetch(ByVal url As String) As Byte()
            Using client As New Net.WebClient
                Return client.DownloadData(New Uri(url))
            End Using
        End Function

        ''' <summary>There are no short names here: the buffer gets the path itself.</summary>
        Public Shared Function GetShortPathName(ByVal lpszLongPath As String, ByVal lpszShortPath As StringBuilder, ByVal cchBuffer As Integer) As Integer
            lpszShortPath.Length = 0
            lpszShortPath.Append(lpszLongPath)
            Return lpszLongPath.Length
        End Function

        Public Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
            Dim value As Integer = 0
            SyncLock _windowLongs
                _windowLongs.TryGetValue(hWnd.ToString() & ":" & nIndex, value)
            End SyncLock
            Return value
        End Function

        Public Shared Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
            SyncLock _windowLongs
                Dim previous As Integer = GetWindowLong(hWnd, nIndex)
                _windowLongs(hWnd.ToString() & ":" & nIndex) = dwNewLong
                Return previous
            End SyncLock
        End Function

    End Class

End Namespace
