Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic.CallType

Partial Class ClassKabucomE2
    Inherits ClassBase
    Implements IClassKabucomE2

#Region "画面キャプチャ"
    'EnumChildWindows用デリゲート
    Private Delegate Function D_EnumChildWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As IntPtr

#End Region

End Class
