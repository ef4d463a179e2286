''' <summary>
''' A simple class to help you return the full paths to the various system folders.
''' </summary>
Public Class CommonFolders

  Private Declare Function GetDesktopWindow Lib "user32.dll" () As Integer

  ''' <summary>
  ''' Returns the desired folder.
  ''' </summary>
  ''' <param name="CSIDL">CSIDL to return</param>
  ''' <returns>The requested folder as a <see cref="String">String</see>.</returns>
  Public Function GetFolder(ByVal CSIDL As CSIDLs) As String

    Dim n As Integer
    Dim s As String
    Dim hWnd As Integer

    ' MAX_PATH is the buffer size SHGetPathFromIDList expects for the path it writes.
    s = New String(" "c, MAX_PATH)

    hWnd = GetDesktopWindow

    'return the special folder location
    If SHGetSpecialFolderLocation(hWnd, CSIDL, n) = 0 Then
      If SHGetPathFromIDList(n, s) > 0 Then
        s = s.Split(Chr(0))(0)
      End If

      ' The item ID list is allocated by the shell, so it is freed here, and only when the
      ' location lookup succeeded.
      CoTaskMemFree(n)
    End If

    Return s

  End Function

End Class

''' <summary>
''' The system folders that the controls look up, at their Windows CSIDL values.
''' </summary>
Public Enum CSIDLs As Integer
  CSIDL_DESKTOP = 0
  CSIDL_PERSONAL = 5
  CSIDL_BITBUCKET = 10
  CSIDL_DRIVES = 17
End Enum
