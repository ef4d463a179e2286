' Builds a read-only list of the system's logical drives and caches each drive's type, volume
' label, file system, serial and space figures. The constructor asks Windows for the drive root
' strings and creates one Drive per non-blank entry; each Drive reads its type and then calls
' Refresh to fill the volume and space fields. Lookup by letter refreshes removable drives before
' returning them, so media changes show up, while fixed drives keep the values read at
' construction until Refresh is called again.
Imports System.ComponentModel

''' <summary>
''' A collection of the logical drives on the system.
''' </summary>
Public Class DriveInfo
  Inherits ReadOnlyCollectionBase

  ''' <summary>
  ''' Passed to SetErrorMode in Refresh so that querying an empty removable drive fails quietly with
  ''' a zero return instead of raising the system's critical-error dialog.
  ''' </summary>
  Private Const SEM_FAILCRITICALERRORS As Integer = 1
  Private Const FS_VOLUME_IS_COMPRESSED As Integer = 32768
  Private Const FS_FILE_COMPRESSION As Integer = 16

  Private Declare Function SetErrorMode Lib "kernel32" (ByVal wMode As Integer) As Integer

  Private Declare Function GetVolumeInformation Lib "kernel32.dll" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String,
                                                                                                 ByVal lpVolumeNameBuffer As String,
                                                                                                 ByVal nVolumeNameSize As Integer,
                                                                                                 ByRef lpVolumeSerialNumber As Integer,
                                                                                                 ByRef lpMaximumComponentLength As Integer,
                                                                                                 ByRef lpFileSystemFlags As Integer,
                                                                                                 ByVal lpFileSystemNameBuffer As String,
                                                                                                 ByVal nFileSystemNameSize As Integer) As Integer

  ''' <summary>
  ''' The return is typed as DriveTypes, so the Windows drive-type code lands directly on the enum
  ''' members below.
  ''' </summary>
  Private Declare Function GetDriveType Lib "kernel32.dll" Alias "GetDriveTypeA" (ByVal nDrive As String) As DriveTypes

  Private Declare Function GetDiskFreeSpaceEx Lib "kernel32.dll" Alias "GetDiskFreeSpaceExA" (ByVal lpDirectoryName As String,
                                                                                             ByRef lpFreeBytesAvailableToCaller As ULong,
                                                                                             ByRef lpTotalNumberOfBytes As ULong,
                                                                                             ByRef lpTotalNumberOfFreeBytes As ULong) As Integer

  Private Declare Function SetVolumeLabel Lib "kernel32.dll" Alias "SetVolumeLabelA" (ByVal lpRootPathName As String,
                                                                                     ByVal lpVolumeName As String) As Integer

  Private Declare Function GetLogicalDriveStrings Lib "kernel32.dll" Alias "GetLogicalDriveStringsA" (ByVal nBufferLength As Integer,
                                                                                                     ByVal lpBuffer As String) As Integer

  ''' <summary>
  ''' Gets a drive by its position in the collection.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal Index As Integer) As Drive
    Get
      ' Any out-of-range index throws from the underlying ArrayList rather than returning Nothing.
      Return CType(InnerList(Index), Drive)
    End Get
  End Property

  ''' <summary>
  ''' Gets a drive by its letter.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal DriveLetter As Char) As Drive
    Get
      Dim D As Drive
      Dim i As Integer
      Dim Count As Integer = InnerList.Count

      ' Drive letters are stored upper-case, so lower-case input such as "c"c is folded to "C"c
      ' before the comparison.
      DriveLetter = Char.ToUpper(DriveLetter)

      For i = 0 To Count - 1
        D = CType(InnerList(i), Drive)
        If D.DriveLetter = DriveLetter Then
          ' Only removable drives are re-read here, so a disk inserted or swapped after
          ' construction reports its current label and space.
          If D.DriveType = DriveTypes.DRIVE_REMOVABLE Then
            D.Refresh()
          End If
          Return D
        End If
      Next

      ' Nothing comes back when no drive has the letter.
      Return Nothing
    End Get
  End Property

  Public Sub New()

    Dim D As Drive
    Dim sDrives() As String
    Dim s As String = New String(" "c, 260)
    Dim i As Integer

    ' The buffer receives the roots as null-terminated strings, such as "C:\" and "D:\", with an
    ' extra null after the last one.
    GetLogicalDriveStrings(s.Length, s)

    ' Only trailing nulls are trimmed; the buffer was filled with spaces beforehand, so the text
    ' after the double null stays as a run of spaces.
    s = s.TrimEnd(Chr(0))
    sDrives = s.Split(Chr(0))

    For i = 0 To sDrives.GetUpperBound(0)
      ' Splitting "C:\", null, "D:\", null, null, then spaces yields "C:\", "D:\", "" and a blank
      ' run; this test drops the last two, leaving two drives.
      If sDrives(i).Trim <> "" Then
        D = New Drive(sDrives(i))
        InnerList.Add(D)
      End If
    Next

  End Sub

  ''' <summary>
  ''' A single logical drive.
  ''' </summary>
  Public Class Drive

    Private m_Free As Long
    Private m_Size As Long
    Private m_Available As Long
    Private m_Drive As String
    Private m_Type As DriveTypes
    Private m_VolumeName As String
    Private m_FileSystem As String
    Private m_Serial As String
    Private _Ready As Boolean = False

    <Category("DriveInfo"), Browsable(True)>
    Public ReadOnly Property DriveIsReady As Boolean
      Get
        ' False when the last Refresh could not read volume information, for example for a
        ' removable drive with no media; the other fields then keep their earlier values.
        Return _Ready
      End Get
    End Property

    <Browsable(True), Category("DriveInfo")>
    Public ReadOnly Property DriveLetter As String
      Get
        Return m_Drive
      End Get
    End Property

    <Category("DriveInfo"), Browsable(True)>
    Public ReadOnly Property DriveType As DriveTypes
      Get
        Return m_Type
      End Get
    End Property

    <Browsable(True), Category("DriveInfo")>
    Public ReadOnly Property AvailableSpace As Long
      Get
        Return m_Available
      End Get
    End Property

    <Browsable(True), Category("DriveInfo")>
    Public ReadOnly Property FreeSpace As Long
      Get
        Return m_Free
      End Get
    End Property

    <Category("DriveInfo"), Browsable(True)>
    Public ReadOnly Property DriveSize As Long
      Get
        Return m_Size
      End Get
    End Property

    <Browsable(True), Category("DriveInfo")>
    Public ReadOnly Property FileSystem As String
      Get
        Return m_FileSystem
      End Get
    End Property

    <Browsable(True), Category("DriveInfo")>
    Public ReadOnly Property Serial As String
      Get
        Return m_Serial
      End Get
    End Property

    <Browsable(True), Category("DriveInfo")>
    Public Property VolumeLabel As String
      Get
        Return m_VolumeName
      End Get
      Set(ByVal value As String)
        ' The cached label changes only when Windows accepts the new label, so a failed set leaves
        ' VolumeLabel showing the label on disk.
        If SetVolumeLabel(m_Drive & ":\", value) <> 0 Then
          m_VolumeName = value
        End If
      End Set
    End Property

    Friend Sub New(ByVal DriveLetter As String)

      ' DriveLetter here is the full root string such as "C:\", which GetDriveType needs; only its
      ' first character is kept afterwards.
      m_Type = GetDriveType(DriveLetter)
      ' Stored as the single upper-case letter, and every later API call rebuilds the root as
      ' letter & ":\".
      m_Drive = Char.ToUpper(DriveLetter.Chars(0))
      Refresh()

    End Sub

    ''' <summary>
    ''' Reads the volume information and the free space of the drive again.
    ''' </summary>
    Public Sub Refresh()

      Dim MaxLen As Integer
      Dim Flags As Integer = 0
      Dim FreeToCaller As ULong
      Dim Ret As Integer
      Dim TotalBytes, TotalFree As ULong
      Dim OldMode, SerialNum As Integer
      Dim sSerial, sFileSystem As String
      Dim VolName As String = New String(" "c, 256)

      sFileSystem = New String(" "c, 256)

      ' The previous error mode is saved and restored right after the one call, so the
      ' quiet-failure setting does not leak into the rest of the process.
      OldMode = SetErrorMode(SEM_FAILCRITICALERRORS)
      Ret = GetVolumeInformation(m_Drive & ":\", VolName, Len(VolName), SerialNum, MaxLen, Flags, sFileSystem, Len(sFileSystem))
      SetErrorMode(OldMode)

      ' Cleared before the result is checked, so a drive that was ready and has since lost its
      ' media reports not ready.
      _Ready = False

      If Ret <> 0 Then
        _Ready = True

        ' The API writes a null-terminated string into the space-filled buffer; the text before
        ' the first null is the value.
        VolName = VolName.Split(Chr(0))(0)
        sFileSystem = sFileSystem.Split(Chr(0))(0)

        ' The serial is formatted as lower-case hex, padded to eight digits, split into two groups
        ' of four and upper-cased: 0x12AB becomes "12ab", then "000012ab", then "0000:12AB". A
        ' negative Integer formats as eight hex digits, so padding is not needed there.
        sSerial = SerialNum.ToString("x").TrimEnd()
        sSerial = sSerial.PadLeft(8, "0"c)
        sSerial = sSerial.Substring(0, 4) & ":" & sSerial.Substring(sSerial.Length - 4)

        m_VolumeName = VolName
        m_Serial = sSerial.ToUpper
        m_FileSystem = sFileSystem

        ' Space figures are updated only when both the volume query and this call succeed;
        ' otherwise the previous values remain.
        If GetDiskFreeSpaceEx(m_Drive & ":\", FreeToCaller, TotalBytes, TotalFree) > 0 Then
          m_Free = Convert.ToInt64(TotalFree)
          m_Size = Convert.ToInt64(TotalBytes)
          m_Available = Convert.ToInt64(FreeToCaller)
        End If
      End If

    End Sub

  End Class

  ''' <summary>
  ''' The type of a drive.
  ''' </summary>
  Public Enum DriveTypes As Integer
    DRIVE_ERROR = 0
    ''' <summary>
    ''' Shares the value 0 with DRIVE_ERROR, so both names match the same drive-type result.
    ''' </summary>
    DRIVE_UKNOWN = 0
    DRIVE_NO_ROOT_DIR = 1
    DRIVE_REMOVABLE = 2
    DRIVE_FIXED = 3
    DRIVE_REMOTE = 4
    DRIVE_CDROM = 5
    DRIVE_RAMDISK = 6
  End Enum

End Class
