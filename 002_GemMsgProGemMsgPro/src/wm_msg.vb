''' <summary>
''' Defines two window message numbers, 3000 and 3001, above WM_USER (1024), the range set aside for
''' private messages.
''' </summary>
Public Class wm_msg

    Public Const WM_pass_info As Integer = 3000
    Public Const WM_log As Integer = 3001

End Class
