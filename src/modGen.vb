' Gathers the Win32 and shell declarations the controls share, together with helpers that turn
' file times into locale date and time text and that fetch folder and shell icons.
' GetFileDateTimeStr takes a FILETIME through local time and SYSTEMTIME, then joins the short date
' and the time without seconds. Icon helpers work either through the system image list index or by
' extracting an icon from shell32.dll and copying it at 16x16. A module-level DriveInfo is built
' once, when the module's shared fields are initialized.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
''' <summary>
''' General Purpose Functions that don't fit into anywhere else.
''' </summary>
Friend Module modGen

#Region "Declarations"

  ''' <summary>
  ''' Gets the Path from a ID list.
  ''' </summary>
  Friend Declare Function SHGetPathFromIDList Lib "shell32" Alias "SHGetPathFromIDListA" (ByVal pidl As Integer, ByVal pszPath As String) As Integer

  ''' <summary>
  ''' Free the ID list.
  ''' </summary>
  Friend Declare Sub CoTaskMemFree Lib "ole32" (ByVal pv As Integer)

  ''' <summary>
  ''' Gets The Special Folder Location from an ID list.
  ''' </summary>
  Friend Declare Function SHGetSpecialFolderLocation Lib "shell32" (ByVal hwndOwner As Integer, ByVal nFolder As Integer, ByRef pidl As Integer) As Integer

  ''' <summary>
  ''' Both format declarations marshal lpFormat as an ANSI pointer, so passing vbNullString sends a
  ''' null pointer and lets the locale pick the format.
  ''' </summary>
  Private Declare Function GetDateFormat Lib "kernel32" Alias "GetDateFormatA" (ByVal Locale As Integer,
                                                                               ByVal dwFlags As Integer,
                                                                               ByRef lpDate As SYSTEMTIME,
                                                                               <MarshalAs(UnmanagedType.LPStr)> ByVal lpFormat As String,
                                                                               ByVal lpDateStr As String,
                                                                               ByVal cchDate As Integer) As Integer

  Private Declare Function GetTimeFormat Lib "kernel32" Alias "GetTimeFormatA" (ByVal Locale As Integer,
                                                                               ByVal dwFlags As Integer,
                                                                               ByRef lpTime As SYSTEMTIME,
                                                                               <MarshalAs(UnmanagedType.LPStr)> ByVal lpFormat As String,
                                                                               ByVal lpTimeStr As String,
                                                                               ByVal cchTime As Integer) As Integer

  Private Const TIME_NOSECONDS As Integer = &H2
  ''' <summary>
  ''' Asks for the locale's default formats rather than the user's customized ones; the value is the
  ''' high bit, which reads as negative in an Integer.
  ''' </summary>
  Friend Const LOCALE_NOUSEROVERRIDE As Integer = &H80000000
  Friend Const DATE_SHORTDATE As Integer = &H1
  Friend Const LOCALE_USER_DEFAULT As Integer = &H400
  Friend Const MAXDWORD As Double = &HFFFFFFFFL
  Friend Const MAX_PATH As Integer = 260
  Friend Const FILE_ATTRIBUTE_HIDDEN As Integer = &H2
  Friend Const FILE_ATTRIBUTE_DIRECTORY As Integer = &H10

  ''' <summary>
  ''' Sequential layout keeps the eight 16-bit fields in the order Windows writes them through the
  ''' ByRef SYSTEMTIME arguments.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential)> Friend Structure SYSTEMTIME
    Public wYear As Short
    Public wMonth As Short
    Public wDayOfWeek As Short
    Public wDay As Short
    Public wHour As Short
    Public wMinute As Short
    Public wSecond As Short
    Public wMilliseconds As Short
  End Structure

  <StructLayout(LayoutKind.Sequential)> Friend Structure WIN32_FIND_DATA
    Public dwFileAttributes As Integer
    Public ftCreationTime As FILETIME
    Public ftLastAccessTime As FILETIME
    Public ftLastWriteTime As FILETIME
    ''' <summary>
    ''' The 64-bit size is High * 2^32 + Low. Because Low is an Integer, a low part of 2^31 or more
    ''' reads as negative, so it is masked with &amp;HFFFFFFFF before use.
    ''' </summary>
    Public nFileSizeHigh As Integer
    ''' <summary>
    ''' Low 32 bits of the file size.
    ''' </summary>
    Public nFileSizeLow As Integer
    Public dwReserved0 As Integer
    Public dwReserved1 As Integer
    ''' <summary>
    ''' A fixed inline buffer of 260 characters, matching MAX_PATH, so the structure has the size
    ''' FindFirstFile and FindNextFile fill in.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=260)>
    Public cFileName As String
    <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=14)>
    Public cAlternate As String
  End Structure

  Friend Structure SHFILEINFO
    Friend hIcon As IntPtr
    Friend iIcon As Integer
    Friend dwAttributes As Integer
    <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=260)>
    Friend szDisplayName As String
    <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=80)>
    Friend szTypeName As String
  End Structure

  Friend Const SHGFI_ICON As Integer = 256 ' get icon
  Friend Const SHGFI_DISPLAYNAME As Integer = 512 'get display name
  Friend Const SHGFI_TYPENAME As Integer = 1024 ' get type name
  Friend Const SHGFI_ATTRIBUTES As Integer = 2048 ' get attributes
  Friend Const SHGFI_ICONLOCATION As Integer = 4096 ' get icon location
  Friend Const SHGFI_EXETYPE As Integer = 8192 'return exe type
  Friend Const SHGFI_SYSICONINDEX As Integer = 16384 ' get system icon index
  Friend Const SHGFI_LINKOVERLAY As Integer = 32768 ' put a link overlay on icon 
  Friend Const SHGFI_SELECTED As Integer = 65536 'show icon in selected state
  Friend Const SHGFI_ATTR_SPECIFIED As Integer = 131072 ' get only specified attributes
  Friend Const SHGFI_LARGEICON As Integer = 0 ' get large icon 
  Friend Const SHGFI_SMALLICON As Integer = 1 ' get small icon 
  Friend Const SHGFI_OPENICON As Integer = 2 'get open icon
  Friend Const SHGFI_SHELLICONSIZE As Integer = 4 ' get shell size icon 
  Friend Const SHGFI_PIDL As Integer = 8 ' pszPath is a pidl 
  Friend Const SHGFI_USEFILEATTRIBUTES As Integer = 16 ' use passed dwAttribute

  ''' <summary>
  ''' The three SHGetFileInfo declarations bind the same export: one takes a pidl as an Integer, the
  ''' other two take a path string and differ only in whether the return comes back as an IntPtr or
  ''' an Integer.
  ''' </summary>
  Friend Declare Function SHGetFileInfo Lib "shell32.dll" Alias "SHGetFileInfoA" (ByVal pszPath As Integer, ByVal dwFileAttributes As Integer, ByRef spi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As Integer
  Friend Declare Function SHGetFileInfoI Lib "shell32.dll" Alias "SHGetFileInfoA" (ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef spi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
  Friend Declare Function SHGetFileInfo Lib "shell32.dll" Alias "SHGetFileInfoA" (ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef spi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As Integer
  ''' <summary>
  ''' Two overloads of the same export, so lParam can be passed either as an Integer or as an
  ''' IntPtr.
  ''' </summary>
  Friend Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
  Friend Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As Integer
  Friend Declare Function FileTimeToLocalFileTime Lib "kernel32" (ByRef lpFileTime As FILETIME,
                                                        ByRef lpLocalFileTime As FILETIME) As Integer

  Friend Declare Function FileTimeToSystemTime Lib "kernel32" (ByRef lpFileTime As FILETIME,
                                                     ByRef lpSystemTime As SYSTEMTIME) As Integer

  Friend Declare Function FindFirstFile Lib "kernel32" Alias "FindFirstFileA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String,
                                                                      ByRef lpFindFileData As WIN32_FIND_DATA) As Integer

  Friend Declare Function FindNextFile Lib "kernel32" Alias "FindNextFileA" (ByVal hFindFile As Integer,
                                                               ByRef lpFindFileData As WIN32_FIND_DATA) As Integer

  Friend Declare Function FindClose Lib "kernel32" (ByVal hFindFile As Integer) As Integer

  Private Declare Function ExtractIconI Lib "shell32.dll" Alias "ExtractIconA" (ByVal hInst As Integer, ByVal lpszExeFileName As String, ByVal nIconIndex As Integer) As IntPtr
  Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Integer

  ''' <summary>
  ''' Creating it enumerates every drive and reads its volume information straight away, so that
  ''' cost falls on the first use of the module.
  ''' </summary>
  Friend Drives As New DriveInfo

#End Region

#Region "Subs and Functions"

  Private Function GetFileDateStr(ByVal st As SYSTEMTIME) As String

    Dim S As String
    Dim Ret As Integer

    S = New String(" "c, 64)

    ' Returns the count of characters written including the terminating null, or 0 when formatting
    ' fails.
    Ret = GetDateFormat(LOCALE_USER_DEFAULT, LOCALE_NOUSEROVERRIDE Or DATE_SHORTDATE, st, vbNullString, S, 64)

    ' With Option Strict off, a nonzero count is treated as True; on 0 the function falls through
    ' and returns Nothing.
    If Ret Then

      ' Drops the terminating null: a 9-character date gives Ret = 10 and Substring(0, 9).
      Return S.Substring(0, Ret - 1)

    End If

  End Function

  Private Function GetFileTimeStr(ByVal st As SYSTEMTIME) As String

    Dim S As String
    Dim Ret As Integer

    S = New String(" "c, 64)

    ' TIME_NOSECONDS leaves out the seconds, so 14:05:37 formats as hours and minutes only, in the
    ' locale's pattern.
    Ret = GetTimeFormat(LOCALE_USER_DEFAULT, LOCALE_NOUSEROVERRIDE Or TIME_NOSECONDS, st, vbNullString, S, 64)

    If Ret Then

      ' As with the date, Ret counts the terminating null, which is cut off here.
      Return S.Substring(0, Ret - 1)

    End If

  End Function

  Friend Function GetFileDateTimeStr(ByVal ftFile As FILETIME) As String

    Dim ftLocal As FILETIME, st As SYSTEMTIME

    ' The FILETIME from the file system is in UTC; it is turned into local time before being split
    ' into calendar fields, so the text shows the local clock.
    FileTimeToLocalFileTime(ftFile, ftLocal)
    FileTimeToSystemTime(ftLocal, st)

    ' The result is the short date, a space, then the time, for example a date followed by "
    ' 14:05".
    Return GetFileDateStr(st) & " " & GetFileTimeStr(st)

  End Function

  ''' <summary>
  ''' Find out what the Index of the Default Folder Icon on the System ins
  ''' </summary>
  Friend Function GetFolderIconIndex(Optional ByVal Selected As Boolean = False) As Integer

    Dim Flags As Integer
    Dim sfo As New SHFILEINFO
    Dim sPath As String

    ' The System folder serves as a sample folder, so the index returned is the one the system
    ' image list uses for ordinary folders.
    sPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
    Flags = SHGFI_SYSICONINDEX

    If Selected Then
      ' Adds the open-folder flag, so the index is for the opened folder icon shown on selected
      ' nodes.
      Flags = Flags Or SHGFI_OPENICON
    End If

    Call SHGetFileInfo(sPath, 0, sfo, 352, Flags)

    ' Only iIcon is read; with SHGFI_SYSICONINDEX alone no icon handle is placed in hIcon, so
    ' nothing has to be freed.
    Return sfo.iIcon

  End Function

  ''' <summary>
  ''' Gets an Icon from Shell32.dll.
  ''' </summary>
  Friend Function GetShellIcon(Index As Integer) As Icon

    Dim hIcon As IntPtr, sPath As String

    sPath = Environment.GetFolderPath(Environment.SpecialFolder.System) & "\shell32.dll"
    ' Index is the icon's position inside shell32.dll in the System folder.
    hIcon = ExtractIconI(0, sPath, Index)
    Dim Ico As Icon = Icon.FromHandle(hIcon)
    ' The 16x16 icon is built from Ico before DestroyIcon releases the handle that Ico wraps.
    GetShellIcon = New Icon(Ico, 16, 16)

    DestroyIcon(hIcon)

  End Function

#End Region

End Module
