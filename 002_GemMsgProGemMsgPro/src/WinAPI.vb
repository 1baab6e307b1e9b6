' Four overloads bind to the same USER32 SendMessage entry point, so callers can pass wParam and
' lParam as either Int32 or IntPtr without converting; the result comes back as an IntPtr.
Imports System.Runtime.InteropServices

''' <summary>
''' The compiler picks among the overloads by the static types of wp and lp, so each argument is
''' marshalled exactly as declared in the chosen signature.
''' </summary>
Public Class WinAPI
    '***
    '*** SendMessage
    '***
    ' 1) WPは Int32 / LPは Int32
    <DllImport("USER32.dll", EntryPoint:="SendMessage")>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Int32, ByVal wp As Int32, ByVal lp As Int32) As IntPtr
    End Function
    ' 2) WPは IntPtr / LPは Int32
    <DllImport("USER32.dll", EntryPoint:="SendMessage")>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Int32, ByVal wp As IntPtr, ByVal lp As Int32) As IntPtr
    End Function
    ' 3) WPは Int32 / LPは IntPtr
    <DllImport("USER32.dll", EntryPoint:="SendMessage")>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Int32, ByVal wp As Int32, ByVal lp As IntPtr) As IntPtr
    End Function
    ' 4) WPは IntPtr / LPは IntPtr
    <DllImport("USER32.dll", EntryPoint:="SendMessage")>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Int32, ByVal wp As IntPtr, ByVal lp As IntPtr) As IntPtr
    End Function

End Class
