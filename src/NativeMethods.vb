' Declares Win32 entry points in wininet.dll and user32.dll that report the internet connection
' state, the foreground window and the process that owns a window.
Option Explicit On
Option Strict On

Imports System
Imports System.Security
Imports System.Runtime.InteropServices
Imports System.Management

<Serializable()> Friend NotInheritable Class NativeMethods

    <DllImport("wininet.dll", SetLastError:=True)> _
    Friend Shared Function InternetGetConnectedState(ByRef lpdwFlags As Integer, ByVal dwReserved As Integer) As Integer
    End Function

    <DllImport("user32.dll", SetLastError:=True)> _
    Friend Shared Function GetForegroundWindow() As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)> _
    Friend Shared Function GetWindowThreadProcessId(ByVal hwnd As IntPtr, ByRef lpdwProcessID As Integer) As Integer
    End Function

    ''' <summary>
    ''' The private constructor means the class cannot be instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
