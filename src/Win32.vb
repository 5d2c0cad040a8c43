Imports System.Runtime.InteropServices

''' <summary>Windows message values read by the controls.</summary>
Friend NotInheritable Class Win32
  ''' <summary>Sent when a window is being destroyed.</summary>
  Public Const WM_DESTROY As Integer = &H2
End Class

''' <summary>The Windows shell functions that the icon manager calls.</summary>
Friend NotInheritable Class Win32Helper
  <DllImport("shell32.dll", CharSet:=CharSet.Unicode)> _
  Public Shared Function SHGetFileInfoW(ByVal in_path As String, ByVal in_attributes As Integer, ByVal in_buffer As IntPtr, ByVal in_size As Integer, ByVal in_flags As Integer) As Integer
  End Function

  <DllImport("shell32.dll", CharSet:=CharSet.Unicode)> _
  Public Shared Function ExtractIconEx(ByVal in_path As String, ByVal in_index As Integer, ByRef out_large As IntPtr, ByRef out_small As IntPtr, ByVal in_count As Integer) As Integer
  End Function

  <DllImport("user32.dll")> _
  Public Shared Function DestroyIcon(ByVal in_icon As IntPtr) As Boolean
  End Function
End Class
