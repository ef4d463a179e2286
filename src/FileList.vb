' A ListView that lists the files, and optionally the subfolders, of the Folder path, or the
' drives when Folder is empty, with icons drawn from the shell's system image list. Most property
' setters call UpdateFileList, which clears the items and enumerates the folder with FindFirstFile
' and FindNextFile, or the drive list. Unless ShowDetails is off, it then runs UpdateItemsInt,
' which fills in missing icons, display names and type names item by item and raises
' FileListReady. During enumeration only entries within the first page's count get shell lookups,
' so the visible rows fill at once. A linked FolderTree sets Folder through its AfterSelect event,
' and activating a folder item selects the matching tree node. Column clicks sort through a shared
' FileListSorter and mark the header, and with AutoRename a finished label edit renames the file
' or folder on disk.
Option Explicit On 

Imports System.Threading
Imports System.IO

''' <summary>
''' Several members hide ListView's own (Items, SelectedItems, Columns, Sorting), so inside the
''' class MyBase.Items and MyBase.Columns reach the underlying collections while Items returns the
''' FileListItems wrapper; ItemActivate is the event a designer opens by default.
''' </summary>
<System.Drawing.ToolboxBitmapAttribute(GetType(FileList)), _
 System.ComponentModel.DefaultEventAttribute("ItemActivate")> _
Public Class FileList
    Inherits ListView

    ''' <summary>
    ''' DllGetVersion from the common controls library; the structure is passed by reference so the
    ''' library can write the version fields back into it.
    ''' </summary>
    Private Declare Function ComCtlVersion Lib "ComCtl32" Alias "DllGetVersion" (ByRef VerInfo As DLLVERSIONINFO) As Integer

    ''' <summary>
    ''' Mirrors the native version structure field by field; five Integers make it 20 bytes.
    ''' </summary>
    Private Structure DLLVERSIONINFO
        Dim cbSize As Integer
        Dim dwMajorVersion As Integer
        Dim dwMinorVersion As Integer
        Dim dwBuildNumber As Integer
        Dim dwPlatformID As Integer
    End Structure

    ''' <summary>
    ''' Returns only the major version and ignores the call's return code; if nothing is written,
    ''' the default-initialised structure yields 0, which the constructor treats as below 6.
    ''' </summary>
    Private Function GetComCtlVersion() As Integer
        Dim dvi As DLLVERSIONINFO
        ' Len of five Integers gives 20, the size the library expects in cbSize before it fills
        ' the other fields.
        dvi.cbSize = Len(dvi)
        ComCtlVersion(dvi)
        GetComCtlVersion = dvi.dwMajorVersion
    End Function

    ' Events
    Public Event FolderChanged(ByVal sender As Object, ByVal e As FolderChangedEventArgs)
    ''' <summary>
    ''' Raised only for File items; activating a folder, a drive or the '..' entry navigates
    ''' instead.
    ''' </summary>
    <System.ComponentModel.Description("Raised when an items is activated")> _
    Public Event ItemActivate(ByVal sender As Object, ByVal e As ItemActivateEventArgs)
    ''' <summary>
    ''' Raised after a successful on-disk rename under AutoRename; the item already holds its new
    ''' path, and OldFilePath gives the previous one.
    ''' </summary>
    Public Event ItemRenamed(ByVal sender As Object, ByVal fli As FileListItem, ByVal OldFilePath As String)
    ''' <summary>
    ''' Raised at the end of OnAfterLabelEdit, after any rename attempt; with AutoRename on and a
    ''' cancelled edit (Label is Nothing) it is not raised.
    ''' </summary>
    Public Event AfterLabelEdit(ByVal Sender As Object, ByVal e As System.Windows.Forms.LabelEditEventArgs)
    ''' <summary>
    ''' Raised after OnBeforeLabelEdit may already have set CancelEdit for drives and the '..'
    ''' entry.
    ''' </summary>
    Public Event BeforeLabelEdit(ByVal Sender As Object, ByVal e As System.Windows.Forms.LabelEditEventArgs)
    ''' <summary>
    ''' Raised when a folder listing is complete: after UpdateItemsInt's detail pass, or right after
    ''' enumeration when ShowDetails is off. Drive listings and owner-populated lists never raise
    ''' it.
    ''' </summary>
    Public Event FileListReady()

    ' Tree control
    Private WithEvents TV As FolderTree
    ''' <summary>
    ''' Holds the two header sort icons (index 0 ascending, 1 descending); it is created only when
    ''' the common controls major version is below 6.
    ''' </summary>
    Private WithEvents il1 As ImageList

    ' Column headers
    Private WithEvents ColumnHeader1 As FileListColumnHeader
    Private WithEvents ColumnHeader2 As FileListColumnHeader
    Private WithEvents ColumnHeader3 As FileListColumnHeader
    Private WithEvents ColumnHeader4 As FileListColumnHeader

    ' Properties
    Private _ShowFolders As Boolean = False
    ''' <summary>
    ''' When true, UpdateFileList ends by resizing every column.
    ''' </summary>
    Private _AutoSize As Boolean = True
    ''' <summary>
    ''' Set by OnItemActivate just before it changes the folder and cleared by OnFolderChanged, so
    ''' FolderChanged fires only for navigation started inside the list.
    ''' </summary>
    Private _UserChangedFolder As Boolean
    ''' <summary>
    ''' Lower-cased, comma-split Filter patterns read by IsFileIncluded; rebuilt only while a filter
    ''' is on.
    ''' </summary>
    Private _Included() As String
    Private _Excluded() As String

    ''' <summary>
    ''' The shell lookups for an item: icon index, display name and type name. CreateItem adds
    ''' the m_IconSize bit.
    ''' </summary>
    Private Const m_flags As Integer = SHGFI_SYSICONINDEX Or SHGFI_DISPLAYNAME Or SHGFI_TYPENAME
    Private m_IncludeSystemFolders As Boolean = True
    ''' <summary>
    ''' ORed into the shell flags by CreateItem: 1 is SHGFI_SMALLICON and 0 is SHGFI_LARGEICON.
    ''' OnStyleChanged switches it with the view.
    ''' </summary>
    Private m_IconSize As Integer = 1
    ''' <summary>
    ''' True lists entries with the system attribute; EnumFilesAPI turns this into its lNoSystem
    ''' mask.
    ''' </summary>
    Private m_bShowSystem As Boolean = True
    ''' <summary>
    ''' True lists entries with the hidden attribute; EnumFilesAPI turns this into its lNoHidden
    ''' mask.
    ''' </summary>
    Private m_bShowHidden As Boolean = True
    ''' <summary>
    ''' Comma-separated patterns; '*.*' means no filtering, and _FilterOn tracks that.
    ''' </summary>
    Private m_Filter As String = "*.*"
    Private _FilterOn As Boolean
    ''' <summary>
    ''' Starts as a single space, which no trimmed value can equal, so the first Folder assignment
    ''' always triggers a listing; an empty string means the drive list.
    ''' </summary>
    Private m_folder As String = " "
    ''' <summary>
    ''' The inverse of ShowDetails. When true the detail pass is skipped, so entries beyond the
    ''' first page keep no icon and the '..' entry gets icon -1.
    ''' </summary>
    Private _Speed As Boolean = False
    ''' <summary>
    ''' Folder icon index from GetFolderIconIndex, used for the '..' entry when details are on.
    ''' </summary>
    Private _FolderIconIndex As Integer = 0
    ''' <summary>
    ''' Shared sorter: Sorting and OnColumnClick attach it as ListViewItemSorter, and EnumFilesAPI
    ''' detaches it for the length of a listing.
    ''' </summary>
    Private _sorter As New FileListSorter(Me)
    ''' <summary>
    ''' Returned by Items; built with a reference to this control, as is _SelectedItems.
    ''' </summary>
    Private _Items As New FileListItems(Me)
    Private _SelectedItems As New FileListSelectedItems(Me)

    ''' <summary>
    ''' Owns il1, so Dispose releases it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' When true, label edits rename the item on disk, and drives and '..' cannot be edited.
    ''' </summary>
    Private m_bAutoRename As Boolean = False
    Private _ShowParentFolderShortcut As Boolean = True
    ''' <summary>
    ''' When true, UpdateFileList only clears the list, and the caller adds the items.
    ''' </summary>
    Private _OwnerPopulated As Boolean = False

    ''' <summary>
    ''' LVM_GETCOUNTPERPAGE gives how many items fit in the visible area in list or report view; in
    ''' icon views it returns the current item total instead, which right after a clear is 0 or 1,
    ''' so almost no immediate lookups happen there.
    ''' </summary>
    Public Function GetVisibleCount() As Integer
        GetVisibleCount = modGen.SendMessage(Me.Handle.ToInt32, LVM_GETCOUNTPERPAGE, 0, 0)
    End Function

#Region " /* API Declarations */ "

    Private Const LVSIL_NORMAL As Integer = 0       '  normal icon
    Private Const LVSIL_SMALL As Integer = 1    '  small icon - for details view
    Private Const LVSIL_STATE As Integer = 2    '  state image

    Private Const LVM_FIRST As Integer = &H1000 '  ListView messages

    ' Image list constants
    Private Const LVM_SETIMAGELIST As Integer = (LVM_FIRST + 3)
    Private Const LVM_GETCOUNTPERPAGE As Integer = (LVM_FIRST + 40)

    Private Const LVS_SHAREIMAGELISTS As Integer = &H40
    Private Const WS_BORDER As Integer = &H800000
#End Region

    ''' <summary>
    ''' Hands the shell's system image lists to the ListView, so every iIcon index from
    ''' SHGetFileInfo can be used directly as an item's ImageIndex without copying icons.
    ''' </summary>
    Private Sub SetSystemImageLists()
        Dim hHeader As Integer
        Dim hSmallList As Integer = 0
        Dim hLargeList As Integer = 0
        Dim sfi As SHFILEINFO

        ' With SHGFI_SYSICONINDEX and an empty path, the return value is the system image list
        ' handle. SHGFI_SMALLICON asks for the small list.
        hSmallList = SHGetFileInfo("", 0, sfi, 352, SHGFI_SYSICONINDEX Or SHGFI_SMALLICON)

        ' ListView 
        hLargeList = SHGetFileInfo("", 0, sfi, 352, SHGFI_SYSICONINDEX)

        ' Set the small image list to have small icons
        SendMessage(Me.Handle.ToInt32, LVM_SETIMAGELIST, LVSIL_SMALL, hSmallList)

        ' Set the large image list to have large icons
        SendMessage(Me.Handle.ToInt32, LVM_SETIMAGELIST, LVSIL_NORMAL, hLargeList)

        ' Before version 6 the header has no sort arrows of its own, so il1's icons are attached
        ' to the header for ShowHeaderIcon to reference by index.
        If Not _CCTL60 Then
            hHeader = SendMessage(Me.Handle.ToInt32, LVM_GETHEADER, 0, 0)
            SendMessage(hHeader, HDM_SETIMAGELIST, 3, il1.Handle.ToInt32)
        End If
    End Sub


    ''' <summary>
    ''' Order matters: the version check decides whether il1 exists, and SetSystemImageLists, which
    ''' reads il1 and the control handle, runs last.
    ''' </summary>
    Public Sub New()
        MyBase.new()

        _CCTL60 = GetComCtlVersion() >= 6

        ' This line is important. It will initialize the system image list and
        ' retreive the handle... by accessing something in modGen
        _FolderIconIndex = GetFolderIconIndex(False)

        ' The container that owns il1; it is released in Dispose.
        components = New System.ComponentModel.Container()

        ColumnHeader1 = New FileListColumnHeader()
        ColumnHeader2 = New FileListColumnHeader(FileListColumnHeader.ColumnTypes.NumberBased)
        ColumnHeader3 = New FileListColumnHeader()
        ColumnHeader4 = New FileListColumnHeader()

        ColumnHeader1.Text = "Name"
        ColumnHeader1.Width = 200
        ColumnHeader2.Text = "Size"
        ColumnHeader2.TextAlign = HorizontalAlignment.Right
        ColumnHeader3.Text = "Type"
        ColumnHeader4.Text = "Modified"

        If Not _CCTL60 Then

            il1 = New ImageList(components)
            il1.ColorDepth = ColorDepth.Depth8Bit
            il1.ImageSize = New Size(16, 16)
            il1.TransparentColor = System.Drawing.Color.Transparent

            ' The first icon added (index 0) is shown for ascending sorts and the second (index 1)
            ' for descending ones, matching the imgIconNo values OnColumnClick passes to
            ' ShowHeaderIcon.
            Dim x As New Icon(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("ZenvaRo.Win.FileSystemControls.sa.ico"))
            il1.Images.Add(x)
            x = New Icon(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("ZenvaRo.Win.FileSystemControls.sd.ico"))
            il1.Images.Add(x)
        End If
        ' Fixed order Name, Size, Type, Modified at indexes 0 to 3; the caption properties,
        ' UpdateItemsInt's SubItems(2) and RemoveColumnAt's guard all rely on it.
        MyBase.Columns.AddRange(New ColumnHeader() {ColumnHeader1, ColumnHeader2, ColumnHeader3, ColumnHeader4})

        ' Reading Handle here creates the native window, so the image lists are in place before
        ' any item is added.
        SetSystemImageLists()
    End Sub

#Region " FileList: Inner Methods "

    ''' <summary>
    ''' True when the common controls major version is 6 or higher; it selects the header's built-in
    ''' arrows over il1's icons.
    ''' </summary>
    Private _CCTL60 As Boolean

    ''' <summary>
    ''' The path must exist as a folder or a file. Any other path reaches FileInfo.Length, which
    ''' throws. The date is the last write time, in the same form as the listed items' dates.
    ''' </summary>
    Public Function CreateItem(ByVal FullFileName As String) As FileListItem
        Dim fileSize As String
        Dim eType As FileListItem.ItemTypes
        Dim mTime As Long

        ' Determine Type
        If Directory.Exists(FullFileName) Then
            Dim di As New DirectoryInfo(FullFileName)
            fileSize = ""
            mTime = di.LastWriteTime.ToFileTime
            eType = FileListItem.ItemTypes.Folder
        Else
            Dim fi As New FileInfo(FullFileName)
            ' Size is rounded up to whole kilobytes: 0 bytes shows '0 KB', 1 byte '1 KB' and 1025
            ' bytes '2 KB'.
            Dim nBytes As Double = Math.Ceiling((fi.Length) / 1024)
            fileSize = nBytes.ToString("###,###,###,##0") + " KB"
            mTime = fi.LastWriteTime.ToFileTime
            eType = FileListItem.ItemTypes.File
        End If

        ' Splits the 64-bit file time into FILETIME halves. The shift pair keeps the low half
        ' sign-extended so CInt cannot overflow; for example, &H180000000 gives dwLowDateTime
        ' -2147483648 (bits &H80000000) and dwHighDateTime 1.
        Dim ft As New Runtime.InteropServices.FILETIME With {.dwLowDateTime = CInt(mTime << 32 >> 32), .dwHighDateTime = CInt(mTime >> 32)}
        Return CreateItem(FullFileName, fileSize, GetFileDateTimeStr(ft), eType)
    End Function

    ''' <summary>
    ''' Looks the path up in the shell for its icon, display name and type name at the current icon
    ''' size; EnumDrives uses it for each drive.
    ''' </summary>
    Public Function CreateItem(ByVal FullFileName As String, ByVal sFileSize As String, ByVal sModifiedDate As String, ByVal eType As FileListItem.ItemTypes) As FileListItem
        ' Create the FileListIteml
        Dim nFlags As Integer = m_flags Or m_IconSize

        Dim sFileName As String
        ' The text after the last backslash, used only when the shell gives no display name; for a
        ' drive root such as 'C:\' it is empty.
        sFileName = FullFileName.Substring(FullFileName.LastIndexOf("\") + 1)

        Dim sfi As SHFILEINFO

        ' Possibly, Win9x doesn't support icon extraction
        ' this happens if user is running IE 4.0 and Windows '95
        ' So, try again.
        If SHGetFileInfo(FullFileName, 0, sfi, 352, nFlags) = 0 Then
            ' SHGFI_USEFILEATTRIBUTES lets the shell answer from the name alone, without opening
            ' the file.
            nFlags = nFlags Or SHGFI_USEFILEATTRIBUTES
            SHGetFileInfo(FullFileName, 0, sfi, 352, nFlags)
        End If

        Dim sDisplayName As String

        sDisplayName = sfi.szDisplayName
        If sDisplayName = "" Then
            sDisplayName = sFileName
        End If

        Dim fli As New FileListItem(sDisplayName, FullFileName, sModifiedDate, eType, sfi.iIcon)
        ' Subitems follow the column order: Size, Type, Modified.
        fli.SubItems.Add(sFileSize)
        fli.SubItems.Add(sfi.szTypeName)
        fli.SubItems.Add(sModifiedDate) ' Modified date

        Return fli
    End Function

    ''' <summary>
    ''' The caller's text is kept as the item text. There is no retry with
    ''' SHGFI_USEFILEATTRIBUTES here.
    ''' </summary>
    Public Function CreateItem(ByVal ItemText As String, ByVal FullFileName As String, ByVal sFileSize As String, ByVal sModifiedDate As String, ByVal eType As FileListItem.ItemTypes) As FileListItem
        ' Create the FileListIteml
        Dim nFlags As Integer = m_flags Or m_IconSize

        Dim sfi As SHFILEINFO

        SHGetFileInfo(FullFileName, 0, sfi, 352, nFlags)

        Dim fli As New FileListItem(ItemText, FullFileName, sModifiedDate, eType, sfi.iIcon)

        fli.SubItems.Add(sFileSize)
        fli.SubItems.Add(sfi.szTypeName)
        fli.SubItems.Add(sModifiedDate) ' Modified date
        Return fli
    End Function

    ''' <summary>
    ''' Makes no shell call: the caller supplies the icon index and the type name.
    ''' </summary>
    Public Function CreateItem(ByVal ItemText As String, ByVal FullFileName As String, ByVal sFileSize As String, ByVal sModifiedDate As String, ByVal eType As FileListItem.ItemTypes, ByVal IconIndex As Integer, ByVal sTypeName As String) As FileListItem
        ' Create the FileListIteml
        Dim fli As New FileListItem(ItemText, FullFileName, sModifiedDate, eType, IconIndex)
        fli.SubItems.Add(sFileSize)
        fli.SubItems.Add(sTypeName) ' File type
        fli.SubItems.Add(sModifiedDate) ' Modified date
        Return fli
    End Function

    ''' <summary>
    ''' BeginUpdate and EndUpdate keep the view from redrawing once per selected item.
    ''' </summary>
    Public Sub SelectAll()
        Me.BeginUpdate()

        Dim i As Integer
        For i = 0 To MyBase.Items.Count - 1
            MyBase.Items(i).Selected = True
        Next


        Me.EndUpdate()
    End Sub

#End Region

#Region " FileList: Properties "


    ''' <summary>
    ''' Any assignment rebuilds the list, even with the same value. When True, UpdateFileList
    ''' returns right after clearing, so the caller must add the items, and the columns are not
    ''' auto-sized.
    ''' </summary>
    <System.ComponentModel.Category("FileList"), _
    System.ComponentModel.DefaultValue(GetType(Boolean), "False")> _
    Public Property OwnerPopulated() As Boolean
        Get
            Return _OwnerPopulated
        End Get
        Set(ByVal Value As Boolean)
            _OwnerPopulated = Value

            UpdateFileList()
        End Set
    End Property


    <System.ComponentModel.Category("FileList"), _
    System.ComponentModel.DefaultValue(GetType(Boolean), "False")> _
    Public Property AutoRename() As Boolean
        Get
            Return m_bAutoRename
        End Get
        Set(ByVal Value As Boolean)
            m_bAutoRename = Value
        End Set
    End Property

    ''' <summary>
    ''' Every assignment rebuilds the list, even with an unchanged value; the shortcut appears only
    ''' when ShowFolders is also on.
    ''' </summary>
    <System.ComponentModel.Category("FileList"), _
    System.ComponentModel.DefaultValue(GetType(Boolean), "True")> _
    Public Property ShowParentFolderShortcut() As Boolean
        Get
            Return _ShowParentFolderShortcut
        End Get
        Set(ByVal Value As Boolean)
            _ShowParentFolderShortcut = Value
            UpdateFileList()
        End Set
    End Property

    ''' <summary>
    ''' A default indexed property over the base columns; the DirectCast throws if a column there is
    ''' not a FileListColumnHeader. AutoSizeCols reaches it as Me(i).
    ''' </summary>
    Default Public Shadows ReadOnly Property Columns(ByVal Index As Integer) As FileListColumnHeader
        Get
            Return DirectCast(MyBase.Columns(Index), FileListColumnHeader)
        End Get
    End Property

    ''' <summary>
    ''' Setting an order resets the sort column to 0 (Name) and sorts at once; None detaches the
    ''' sorter, so later items keep their insertion order.
    ''' </summary>
    Public Overloads Property Sorting() As SortOrder
        Get
            Sorting = _sorter.Order
        End Get
        Set(ByVal Value As SortOrder)
            _sorter.Order = Value
            _sorter.Column = 0
            If Value = SortOrder.None Then
                Me.ListViewItemSorter = Nothing
            Else
                If Me.ListViewItemSorter Is Nothing Then
                    Me.ListViewItemSorter = _sorter
                End If
                Sort()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The value is stored inverted in _Speed, so the test Value = _Speed holds only when the new
    ''' value differs from the current one. For example, going from True (_Speed False) to False
    ''' rebuilds the list, while setting True again does nothing.
    ''' </summary>
    <System.ComponentModel.Category("FileList"), _
    System.ComponentModel.DefaultValue(GetType(Boolean), "True")> _
    Public Property ShowDetails() As Boolean
        Get
            Return Not _Speed
        End Get
        Set(ByVal Value As Boolean)
            If Value = _Speed Then
                _Speed = Not Value
                UpdateFileList()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Switching this on sizes the columns at once; switching it off leaves the current widths.
    ''' </summary>
    <System.ComponentModel.Category("FileList"), _
     System.ComponentModel.DefaultValue(GetType(Boolean), "True")> _
    Public Property AutoSizeColumns() As Boolean
        Get
            Return _AutoSize
        End Get
        Set(ByVal Value As Boolean)
            If Value = _AutoSize Then
                Exit Property
            End If

            _AutoSize = Value
            If Value Then
                AutoSizeCols()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Controls whether subfolders and the '..' entry are listed, and whether Folder changes can
    ''' raise FolderChanged.
    ''' </summary>
    <System.ComponentModel.Category("FileList"), _
    System.ComponentModel.DefaultValue(GetType(Boolean), "False")> _
    Public Property ShowFolders() As Boolean
        Get
            Return _ShowFolders
        End Get
        Set(ByVal Value As Boolean)
            If Value = _ShowFolders Then
                Exit Property
            End If
            _ShowFolders = Value
            UpdateFileList()
        End Set
    End Property

    ''' <summary>
    ''' A blank value becomes '*.*', which turns filtering off. Other values are comma-separated
    ''' patterns matched by extension only: '*.TXT,*.log' becomes {'*.txt', '*.log'}, and 'a.Log' is
    ''' listed because '.log' ends the second pattern.
    ''' </summary>
    <System.ComponentModel.Category("FileList"), _
    System.ComponentModel.DefaultValue(GetType(String), "*.*")> Public Property Filter() As String
        Get
            Return m_Filter
        End Get
        Set(ByVal Value As String)
            If Value.Trim = "" Then
                Value = "*.*"
            End If

            m_Filter = Value
            _FilterOn = m_Filter <> "*.*"
            If _FilterOn Then
                _Included = Value.ToLower.Split(","c)
            End If
            UpdateFileList()
        End Set
    End Property

    ''' <summary>
    ''' The four caption properties address columns 0 to 3 by fixed index.
    ''' </summary>
    <System.ComponentModel.Category("FileList"), _
    System.ComponentModel.DefaultValue(GetType(String), "Name")> Public Property ColumnFileNameCaption() As String
        Get
            Return MyBase.Columns(0).Text
        End Get
        Set(ByVal Value As String)
            MyBase.Columns(0).Text = Value
        End Set
    End Property

    <System.ComponentModel.Category("FileList"), _
    System.ComponentModel.DefaultValue(GetType(String), "Size")> Public Property ColumnFileSizeCaption() As String
        Get
            Return MyBase.Columns(1).Text
        End Get
        Set(ByVal Value As String)
            MyBase.Columns(1).Text = Value
        End Set
    End Property

    <System.ComponentModel.Category("FileList"), _
    System.ComponentModel.DefaultValue(GetType(String), "Type")> Public Property ColumnFileTypeCaption() As String
        Get
            Return MyBase.Columns(2).Text
        End Get
        Set(ByVal Value As String)
            MyBase.Columns(2).Text = Value
        End Set
    End Property

    <System.ComponentModel.Category("FileList"), _
    System.ComponentModel.DefaultValue(GetType(String), "Modified")> Public Property ColumnDateModifiedCaption() As String
        Get
            Return MyBase.Columns(3).Text
        End Get
        Set(ByVal Value As String)
            MyBase.Columns(3).Text = Value
        End Set
    End Property


    ''' <summary>
    ''' Changes are compared by Color.Name, so a value with the same name as the current one is
    ''' ignored; any other value rebuilds the list.
    ''' </summary>
    Private _FileNameBackColor As Color = Color.WhiteSmoke
    <System.ComponentModel.Category("FileList")> _
    Public Property FileNameBackColor() As Color
        Get
            Return _FileNameBackColor
        End Get
        Set(ByVal Value As Color)
            If Value.Name = _FileNameBackColor.Name Then
                Exit Property
            End If
            _FileNameBackColor = Value
            UpdateFileList()
        End Set
    End Property


    ''' <summary>
    ''' The value is trimmed before use, and an empty value lists the drives. If listing throws, the
    ''' folder falls back to '.' and is listed again, and a failure there reaches the caller.
    ''' FolderChanged reports whichever folder was finally listed, and only when ShowFolders is on.
    ''' </summary>
    <System.ComponentModel.Category("FileList"), _
    System.ComponentModel.DefaultValue(GetType(String), " ")> Public Property Folder() As String
        Get
            Return m_folder
        End Get
        Set(ByVal Value As String)
            If Value.Trim = m_folder Then
                Exit Property
            End If

            m_folder = Value.Trim
            Try
                UpdateFileList()
                If _ShowFolders Then
                    Dim ae As New FolderChangedEventArgs(m_folder)
                    OnFolderChanged(ae)
                End If
            Catch
                ' '.' is resolved against the process's current directory.
                m_folder = "."
                UpdateFileList()
                If _ShowFolders Then
                    Dim ae As New FolderChangedEventArgs(m_folder)
                    OnFolderChanged(ae)
                End If
            End Try
        End Set
    End Property

    <System.ComponentModel.Category("FileList"), _
    System.ComponentModel.DefaultValue(GetType(Boolean), "True"), _
    System.ComponentModel.Description("Set this value to 'True' to include system folders and files.")> _
    Public Property ShowSystemItems() As Boolean
        Get
            Return m_bShowSystem
        End Get
        Set(ByVal Value As Boolean)
            If m_bShowSystem = Value Then
                Exit Property
            End If
            m_bShowSystem = Value
            UpdateFileList()
        End Set
    End Property


    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property Items() As FileListItems
        Get
            Return _Items
        End Get
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property SelectedItems() As FileListSelectedItems
        Get
            Return _SelectedItems
        End Get
    End Property

    ''' <summary>
    ''' The first selected item, or Nothing when no item is selected.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property SelectedItem() As FileListItem
        Get
            If MyBase.SelectedItems.Count > 0 Then
                Return DirectCast(MyBase.SelectedItems(0), FileListItem)
            End If
            Return Nothing
        End Get
    End Property

    <System.ComponentModel.Category("FileList"), _
    System.ComponentModel.DefaultValue(GetType(Boolean), "True"), _
    System.ComponentModel.Description("Set this value to 'True' to include hidden folders and files.")> _
    Public Property ShowHiddenItems() As Boolean
        Get
            Return m_bShowHidden
        End Get
        Set(ByVal Value As Boolean)
            If m_bShowHidden = Value Then
                Exit Property
            End If
            m_bShowHidden = Value
            UpdateFileList()
        End Set
    End Property

#End Region

#Region " FileList: Public Properties "

    ''' <summary>
    ''' TV is WithEvents, so assigning a tree hooks its AfterSelect to TV_AfterSelect, and the list
    ''' switches at once to the tree's selected node path; assigning Nothing unhooks the tree
    ''' without changing Folder.
    ''' </summary>
    <System.ComponentModel.Category("FileList"), _
   System.ComponentModel.DefaultValue(GetType(Object), "Nothing")> _
   Public Property FolderTree() As FolderTree
        Get
            Return TV
        End Get
        Set(ByVal Value As FolderTree)
            TV = Value
            If Not Value Is Nothing Then
                Folder = Value.SelectedNode.FilePath
            End If
        End Set
    End Property

#End Region


#Region " FileList: Methods "


    Private Function IsFileExcluded(ByVal FileName As String) As Boolean
        Dim i As Integer = FileName.LastIndexOf("."c)
        Dim it As IEnumerator
        it = _Excluded.GetEnumerator

        If i > -1 Then
            Dim ext As String
            ext = FileName.Substring(i)
            While it.MoveNext
                If it.Current.ToString.EndsWith(ext) Then
                    Return True
                End If
            End While
        End If
    End Function

    ''' <summary>
    ''' Compares only the extension after the last dot, lower-cased, with the end of each pattern,
    ''' so any text before the extension in a pattern is ignored ('report*.txt' matches any '.txt').
    ''' A name without a dot, or one that matches no pattern, falls through to the default False.
    ''' </summary>
    Private Function IsFileIncluded(ByVal FileName As String) As Boolean
        Dim i As Integer = FileName.LastIndexOf("."c)
        Dim it As IEnumerator
        it = _Included.GetEnumerator

        If i > -1 Then
            Dim ext As String
            ext = FileName.Substring(i).ToLower
            While it.MoveNext
                If it.Current.ToString.EndsWith(ext) Then
                    Return True
                End If
            End While
        End If
    End Function

    ''' <summary>
    ''' New columns go after the four built-in ones.
    ''' </summary>
    Public Sub AddColumn(ByVal ch As FileListColumnHeader)
        MyBase.Columns.Add(ch)
    End Sub

    Public Sub RemoveColumn(ByVal ch As ColumnHeader)
        RemoveColumnAt(ch.Index)
    End Sub

    ''' <summary>
    ''' Indexes 0 to 3 are the built-in columns and are silently kept; only larger indexes are
    ''' removed.
    ''' </summary>
    Public Sub RemoveColumnAt(ByVal Index As Integer)
        If Index > 3 Then
            MyBase.Columns.RemoveAt(Index)
        End If
    End Sub

#End Region

#Region " FileList: Inner Methods "


    ''' <summary>
    ''' Clears and repaints, then rebuilds the listing: the drives for an empty folder, otherwise
    ''' the folder's entries, followed by the detail pass or FileListReady, and then column sizing.
    ''' </summary>
    Private Sub UpdateFileList()
        Me.BeginUpdate()
        MyBase.Items.Clear()
        Me.EndUpdate()

        ' Lets the cleared list repaint and queued messages run before enumeration starts; those
        ' messages can re-enter this class.
        Application.DoEvents()

        If _OwnerPopulated Then Exit Sub

        If m_folder.Length = 0 Then
            EnumDrives()
        Else
            EnumFilesAPI()
        End If
        Me.EndUpdate()
        Application.DoEvents()
        ' Only folder listings get the detail pass or FileListReady; the drive items already have
        ' their shell data from CreateItem.
        If m_folder.Length > 0 Then
            If Not _Speed Then
                UpdateItems()
            Else
                RaiseEvent FileListReady()
            End If
        End If

        If _AutoSize Then AutoSizeCols()
    End Sub

    ''' <summary>
    ''' -2 is ListView's autosize-to-header width; Me(i) goes through the Columns default property.
    ''' </summary>
    Private Sub AutoSizeCols()
        Dim i As Integer
        For i = 0 To MyBase.Columns.Count - 1
            Me(i).Width = -2
        Next
    End Sub

    ''' <summary>
    ''' Each drive becomes an item whose path is the drive letter plus ':\', looked up through the
    ''' shell by the four-argument CreateItem.
    ''' </summary>
    Private Sub EnumDrives()
        Dim de As DriveInfo.Drive
        Dim ss As String
        For Each de In Drives
            If de.DriveSize > 0 Then
                Dim fileSize As Double
                ' DriveSize is divided twice by 1024: 500107862016 gives 476940.02, shown as
                ' '476,940 MB'. A size of zero or less leaves the column blank.
                fileSize = de.DriveSize / 1024 / 1024
                ss = Format(fileSize, "###,###,### MB")
            Else
                ss = ""
            End If
            Dim fi As FileListItem = CreateItem(de.DriveLetter + ":\", ss, "", FileListItem.ItemTypes.Drive)
            _Items.Add(fi)
        Next


    End Sub


    ''' <summary>
    ''' Lists one folder with FindFirstFile and FindNextFile, applying the hidden, system, dot-name
    ''' and Filter rules, and builds each item directly rather than through CreateItem.
    ''' </summary>
    Private Sub EnumFilesAPI()
        Dim sEnum As String
        sEnum = m_folder
        If sEnum = "" Then Exit Sub
        ' A trailing backslash lets sEnum be joined to each found name to form its full path.
        If Not sEnum.EndsWith("\") Then sEnum &= "\"

        Dim sFileSize As String
        Dim nBytes As Double
        Dim lNoHidden As Integer = FILE_ATTRIBUTE_HIDDEN
        Dim lNoSystem As Integer = 4

        ' The masks work by comparison: an entry is kept when (attributes And bit) differs from
        ' the mask. With hidden items off, lNoHidden equals FILE_ATTRIBUTE_HIDDEN, so a hidden
        ' entry matches and is skipped; with them on the mask is -1, which no masked value equals.
        ' 4 is FILE_ATTRIBUTE_SYSTEM and works the same way.
        If m_bShowHidden Then lNoHidden = -1
        If m_bShowSystem Then lNoSystem = -1

        Dim fi As FileListItem
        Dim bSorterDetached As Boolean
        Dim lpFileData As WIN32_FIND_DATA
        ' A failed search returns INVALID_HANDLE_VALUE (-1), which the hSearch > 0 test skips,
        ' leaving only the '..' entry, if any.
        Dim hSearch As Integer = FindFirstFile(sEnum & "*.*", lpFileData)
        Dim nCount As Integer
        Dim sDateTime As String
        Dim bIncluded As Boolean
        ' The '..' entry carries the current folder path with its trailing backslash, and
        ' OnItemActivate navigates to its ParentDir. It is added to the base collection directly.
        If Me._ShowFolders AndAlso _ShowParentFolderShortcut Then
            If Not _Speed Then
                fi = New FileListItem("..", sEnum, "", FileListItem.ItemTypes.FolderUp, _FolderIconIndex)
            Else
                fi = New FileListItem("..", sEnum, "", FileListItem.ItemTypes.FolderUp, -1)
            End If

            fi.SubItems.Add("") ' file size
            fi.SubItems.Add("Parent Folder") ' file type
            fi.SubItems.Add("") ' modified
            fi.SubItems.Add("")

            MyBase.Items.Add(fi)
        End If

        ' Detaching the sorter while adding keeps the ListView from re-sorting on each insert; it
        ' is reattached after the loop.
        If Not Me.ListViewItemSorter Is Nothing Then
            bSorterDetached = True
            Me.ListViewItemSorter = Nothing
        End If


        Dim sfi As SHFILEINFO
        Dim sFileType As String
        Dim sFile As String
        Dim iIconIndex As Integer
        bIncluded = True
        ' Read once per listing, after the list has been cleared.
        _VisibleCount = GetVisibleCount()

        If hSearch > 0 Then
            Do
                ' Counts every entry the search returns, including '.', '..' and skipped ones, so
                ' the first-page limit below counts found entries, not added items.
                nCount += 1
                ' Names starting with '.' are always skipped, which drops '.' and '..' as well as
                ' any dot-named file or folder.
                If (lpFileData.dwFileAttributes And FILE_ATTRIBUTE_HIDDEN) <> lNoHidden AndAlso _
                    (lpFileData.dwFileAttributes And 4) <> lNoSystem AndAlso Not lpFileData.cFileName.StartsWith(".") Then
                    If (lpFileData.dwFileAttributes And FILE_ATTRIBUTE_DIRECTORY) <> FILE_ATTRIBUTE_DIRECTORY Then

                        sFile = lpFileData.cFileName.Trim


                        ' bIncluded starts True and is recomputed only while a filter is on, so
                        ' without a filter every file passes.
                        If _FilterOn Then
                            bIncluded = IsFileIncluded(sFile)
                        End If

                        If bIncluded Then
                            ' A placeholder type: empty with details on, since the detail pass
                            ' fills column 2 later, and 'File' when that pass is skipped.
                            If Not _Speed Then
                                sFileType = ""
                            Else
                                sFileType = "File"
                            End If
                            iIconIndex = -1

                            ' Only entries within the first page's count get shell data now. Later
                            ' ones keep icon -1 until UpdateItemsInt fills them, or keep it for
                            ' good when ShowDetails is off.
                            If nCount <= _VisibleCount Then
                                If SHGetFileInfo(sEnum & sFile, 0, sfi, 352, m_flags) = 0 Then
                                    SHGetFileInfo(sEnum & sFile, 0, sfi, 352, m_flags Or SHGFI_USEFILEATTRIBUTES)
                                End If

                                ' The shell's display name replaces the file name only when it is
                                ' non-blank and different.
                                If sFile <> sfi.szDisplayName AndAlso Not sfi.szDisplayName.Trim = "" Then
                                    sFile = sfi.szDisplayName
                                End If
                                If sFileType <> sfi.szTypeName Then sFileType = sfi.szTypeName

                                iIconIndex = sfi.iIcon
                            End If

                            ' Joins the two 32-bit halves, with the low half masked by &HFFFFFFFFL
                            ' so a negative Integer counts as unsigned. For example, high 1 and
                            ' low -1 give 8589934591 bytes, rounded up to '8,388,608 KB'.
                            nBytes = Math.Ceiling((lpFileData.nFileSizeHigh * 4294967296.0 + (lpFileData.nFileSizeLow And &HFFFFFFFFL)) / 1024)

                            sFileSize = nBytes.ToString("###,###,###,##0") + " KB"
                            sDateTime = GetFileDateTimeStr(lpFileData.ftLastWriteTime)
                            ' FullName uses the real file name even when the item text shows the
                            ' shell's display name.
                            fi = New FileListItem(sFile, sEnum & lpFileData.cFileName.Trim, sDateTime, FileListItem.ItemTypes.File, iIconIndex)


                            fi.SubItems.Add(sFileSize) ' file size
                            fi.SubItems.Add(sFileType) ' file type
                            fi.SubItems.Add(sDateTime) ' Modified date

                            ' &H800 is FILE_ATTRIBUTE_COMPRESSED; compressed entries are drawn in
                            ' blue.
                            If (lpFileData.dwFileAttributes And &H800) = &H800 Then
                                fi.ForeColor = Drawing.Color.Blue
                            End If

                            _Items.Add(fi)

                        End If
                    ElseIf _ShowFolders Then
                        sFile = lpFileData.cFileName.Trim
                        ' Kept as the type text when no shell lookup is done for this entry.
                        sFileType = "File Folder"
                        iIconIndex = -1

                        If nCount <= _VisibleCount Then
                            If SHGetFileInfo(sEnum & sFile, 0, sfi, 352, m_flags) = 0 Then
                                SHGetFileInfo(sEnum & sFile, 0, sfi, 352, m_flags Or SHGFI_USEFILEATTRIBUTES)
                            End If

                            If sFile <> sfi.szDisplayName AndAlso sFile <> ".." AndAlso Not sfi.szDisplayName.Trim = "" Then
                                sFile = sfi.szDisplayName
                            End If
                            If sFileType <> sfi.szTypeName Then sFileType = sfi.szTypeName

                            iIconIndex = sfi.iIcon
                        End If

                        sFileSize = ""

                        sDateTime = GetFileDateTimeStr(lpFileData.ftLastWriteTime)
                        fi = New FileListItem(sFile, sEnum & lpFileData.cFileName.Trim, sDateTime, FileListItem.ItemTypes.Folder, iIconIndex)
                        fi.SubItems.Add(sFileSize) ' file size
                        fi.SubItems.Add(sFileType) ' file type
                        fi.SubItems.Add(sDateTime) ' Modified date
                        If (lpFileData.dwFileAttributes And &H800) = &H800 Then
                            fi.ForeColor = Drawing.Color.Blue
                        End If
                        _Items.Add(fi)
                    End If
                End If
            Loop While FindNextFile(hSearch, lpFileData)


            ' Close the file
            hSearch = FindClose(hSearch)
        End If

        ' Setting ListViewItemSorter again sorts the whole new listing at once.
        If bSorterDetached Then
            Me.ListViewItemSorter = _sorter
        End If
    End Sub

    ''' <summary>
    ''' Runs the detail pass synchronously on the calling thread.
    ''' </summary>
    Private Sub UpdateItems()
        UpdateItemsInt()
    End Sub

    ''' <summary>
    ''' Set at the end of a nested pass to tell the interrupted outer pass to stop.
    ''' </summary>
    Private _AbortUpdate As Boolean
    ''' <summary>
    ''' True while a detail pass is running; a new pass reads it to learn that it interrupted
    ''' another.
    ''' </summary>
    Private _ThreadBusy As Boolean
    ''' <summary>
    ''' The page item count captured by EnumFilesAPI.
    ''' </summary>
    Private _VisibleCount As Integer = 0
    Private _T As Thread

    ''' <summary>
    ''' Runs on the UI thread. DoEvents after each item keeps the control responsive, and
    ''' _AbortUpdate is checked on every pass. A pass started from DoEvents, for a new listing, runs
    ''' to its end and then sets _AbortUpdate, so the pass it interrupted stops.
    ''' </summary>
    Private Sub UpdateItemsInt()
        Dim sfi As SHFILEINFO
        ' Remembers whether this pass started inside another pass's DoEvents.
        Dim bInterrupted As Boolean = _ThreadBusy
        _ThreadBusy = True

        For Each fi As FileListItem In Items
            ' Trace: pass A starts with _ThreadBusy False, and a folder change during its DoEvents
            ' starts pass B with bInterrupted True. B finishes, raises FileListReady and leaves
            ' _AbortUpdate True. Back in A, this check fires and restores both flags to A's own
            ' False before leaving, so A raises no FileListReady.
            If _AbortUpdate Then
                _ThreadBusy = bInterrupted
                _AbortUpdate = bInterrupted
                Exit Sub
            End If
            ' A Nothing entry ends the loop, but the flags are still reset and FileListReady is
            ' still raised.
            If fi Is Nothing Then Exit For


            ' Items still at icon -1 from EnumFilesAPI, or at index 0, are looked up; the others
            ' keep what they have.
            If fi.ImageIndex <= 0 Then


                SHGetFileInfo(fi.FullName & vbNullChar, 0, sfi, 352, m_flags)
                ' The '..' entry keeps its text even though its path resolves to a real folder.
                If fi.Text <> sfi.szDisplayName AndAlso fi.Text <> ".." AndAlso Not sfi.szDisplayName.Trim = "" Then
                    fi.Text = sfi.szDisplayName
                End If
                ' SubItems(2) is the Type column; the shell's type name replaces the placeholder.
                If fi.SubItems(2).Text <> sfi.szTypeName Then
                    fi.SubItems(2).Text = sfi.szTypeName
                End If
                fi.ImageIndex = sfi.iIcon
            End If
            ' Yields after each item so the list stays responsive; this is where a nested pass can
            ' start.
            Application.DoEvents()
        Next

        _ThreadBusy = bInterrupted
        _AbortUpdate = bInterrupted
        RaiseEvent FileListReady()
    End Sub


    ''' <summary>
    ''' Shifts an overlay image number into bits 8 and up of a ListView item state: overlay 1 gives
    ''' 256 and 2 gives 512.
    ''' </summary>
    Public Function INDEXTOOVERLAYMASK(ByVal iOverlay As Integer) As Integer
        Return iOverlay * 256
    End Function


#End Region

#Region " FileList: Events "

    Private Sub TV_AfterSelect(ByVal sender As Object, ByVal e As AfterSelectEventArgs) Handles TV.AfterSelect
        ' The My Computer node, known by its type, becomes " ", which the Folder setter trims to
        ' empty and so lists drives.
        If e.Node.Type <> FolderTree.NodeTypes.MyComputer Then
            Me.Folder = e.Node.FilePath
        Else
            Me.Folder = " "
        End If
    End Sub


#Region " Win32 API "

    Private Enum GWL_nIndex 'As Integer
        GWL_WNDPROC = (-4)
        GWL_ID = (-12)
        GWL_STYLE = (-16)
        GWL_EXSTYLE = (-20)
    End Enum


    ''' <summary>
    ''' A SendMessage variant that passes an HD_ITEM by reference, so the header receives a pointer
    ''' to the structure.
    ''' </summary>
    Private Declare Function SendMessageHD Lib "USER32" Alias "SendMessageA" _
            (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As HD_ITEM) As Integer

    Private Declare Function GetWindowLong Lib "USER32" Alias "GetWindowLongA" _
            (ByVal hWnd As Integer, ByVal nIndex As GWL_nIndex) As Integer

    Private Declare Function SetWindowLong Lib "USER32" Alias "SetWindowLongA" _
            (ByVal hWnd As Integer, ByVal nIndex As GWL_nIndex, _
             ByVal dwNewLong As Integer) As Integer


    Private Const LVM_GETHEADER As Integer = (LVM_FIRST + 31)



    ' Header item constants
    Private Structure HD_ITEM
        ''' <summary>
        ''' Fields follow the native header item layout in order; mask tells the header which of
        ''' them to read.
        ''' </summary>
        Dim mask As Integer
        Dim cxy As Integer
        Dim pszText As String
        Dim hbm As Integer
        Dim cchTextMax As Integer
        Dim fmt As Integer
        Dim lParam As Integer
        ' Common Controls version 4.70 and above
        Dim iImage As Integer
        Dim iOrder As Integer
    End Structure


    Private Const HDI_BITMAP As Integer = &H10
    Private Const HDI_DI_SETITEM As Integer = &H40
    Private Const HDI_FORMAT As Integer = &H4
    Private Const HDI_IMAGE As Integer = &H20
    Private Const HDI_ORDER As Integer = &H80
    Private Const HDI_TEXT As Integer = &H2
    Private Const HDI_FILTER As Integer = &H100

    Private Const HDF_BITMAP_ON_RIGHT As Integer = &H1000
    Private Const HDF_BITMAP As Integer = &H2000
    Private Const HDF_IMAGE As Integer = &H800
    Private Const HDF_STRING As Integer = &H4000
    Private Const HDFT_HASNOVALUE As Integer = &H8000
    Private Const HDFT_ISNUMBER As Integer = &H1
    Private Const HDFT_ISSTRING As Integer = &H0
    Private Const HDF_SORTDOWN As Integer = &H200
    Private Const HDF_SORTUP As Integer = &H400

    ' Header message constants
    Private Const HDM_FIRST As Integer = &H1200
    Private Const HDM_SETIMAGELIST As Integer = (HDM_FIRST + 8)
    Private Const HDM_SETITEM As Integer = (HDM_FIRST + 4)
    Private Const HDM_GETIMAGELIST As Integer = (HDM_FIRST + 9)

#End Region

    ''' <summary>
    ''' Sets or clears the sort mark on one header column. imgIconNo 0 means ascending and 1
    ''' descending: before version 6 it indexes il1's icons, shown to the right of the text, and
    ''' from 6 it also selects the built-in up or down arrow. With showImage False the format is
    ''' reset to plain text, which removes the mark.
    ''' </summary>
    Private Sub ShowHeaderIcon(ByVal colNo As Integer, ByVal imgIconNo As Integer, ByVal showImage As Boolean)
        Dim hHeader As Integer
        Dim hItem As HD_ITEM

        hHeader = SendMessage(Me.Handle.ToInt32, LVM_GETHEADER, 0, 0)

        hItem.mask = HDI_FORMAT Or HDI_IMAGE
        hItem.pszText = Me.Columns(colNo).Text

        If showImage Then
            hItem.fmt = HDF_STRING Or HDF_IMAGE Or HDF_BITMAP_ON_RIGHT
            If _CCTL60 Then
                If imgIconNo = 0 Then
                    hItem.fmt = hItem.fmt Or HDF_SORTUP
                Else
                    hItem.fmt = hItem.fmt Or HDF_SORTDOWN
                End If
            End If
            hItem.iImage = imgIconNo
        Else
            hItem.fmt = HDF_STRING
        End If
        SendMessageHD(hHeader, HDM_SETITEM, colNo, hItem)

    End Sub

    ''' <summary>
    ''' Refresh rebuilds the listing from disk instead of only repainting.
    ''' </summary>
    Public Overrides Sub Refresh()
        MyBase.Items.Clear()
        UpdateFileList()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region " FileList: Overridden Methods "

    ''' <summary>
    ''' Clicking the sorted column flips its order; clicking another column clears the old column's
    ''' mark and starts the new one ascending. The sorter is attached on first use, and a Column of
    ''' -1 is treated as no previous column.
    ''' </summary>
    Protected Overrides Sub OnColumnClick(ByVal e As ColumnClickEventArgs)
        If Me.ListViewItemSorter Is Nothing Then
            Me.ListViewItemSorter = _sorter
        End If

        If _sorter.Column = e.Column Then
            If _sorter.Order = SortOrder.Ascending Then
                _sorter.Order = SortOrder.Descending
                ShowHeaderIcon(e.Column, 1, True)
            Else
                _sorter.Order = SortOrder.Ascending
                ShowHeaderIcon(e.Column, 0, True)
            End If
        Else
            If _sorter.Column <> -1 Then
                ShowHeaderIcon(_sorter.Column, 1, False)
            End If
            _sorter.Column = e.Column
            _sorter.Order = SortOrder.Ascending
            ShowHeaderIcon(e.Column, 0, True)
        End If
        Sort()
        Me.ColumnHeader2.TextAlign = HorizontalAlignment.Right
    End Sub

    ''' <summary>
    ''' Only m_IconSize changes here. It affects later CreateItem calls, while EnumFilesAPI and
    ''' UpdateItemsInt use m_flags without it.
    ''' </summary>
    Protected Overrides Sub OnStyleChanged(ByVal e As System.EventArgs)
        If Me.View = System.Windows.Forms.View.LargeIcon Then
            m_IconSize = 0
        Else
            m_IconSize = 1
        End If
    End Sub

#End Region

#Region " FileList: Virtual Method "

    ''' <summary>
    ''' Folders and drives navigate: without a tree by setting Folder, with one by selecting the
    ''' matching node, whose AfterSelect then sets Folder. The '..' entry goes to ParentDir, and
    ''' files raise ItemActivate.
    ''' </summary>
    Protected Overrides Sub OnItemActivate(ByVal e As System.EventArgs)
        Dim fi As FileListItem
        fi = Me.SelectedItem
        If fi Is Nothing Then Exit Sub


        Select Case fi.Type
            Case FileListItem.ItemTypes.Folder, FileListItem.ItemTypes.Drive
                _UserChangedFolder = True
                If TV Is Nothing Then
                    Folder = fi.FullName
                Else
                    TV.SelectNodeFromFilePath(fi.FullName)
                End If

            Case FileListItem.ItemTypes.FolderUp
                _UserChangedFolder = True
                Folder = fi.ParentDir


            Case FileListItem.ItemTypes.File
                Dim ae As New ItemActivateEventArgs(fi)
                RaiseEvent ItemActivate(Me, ae)
        End Select
    End Sub

    ''' <summary>
    ''' Raises FolderChanged only for changes flagged by OnItemActivate, then clears the flag;
    ''' Folder assignments from code or from tree clicks stay silent.
    ''' </summary>
    Protected Overridable Sub OnFolderChanged(ByVal e As FolderChangedEventArgs)
        If _UserChangedFolder Then
            RaiseEvent FolderChanged(Me, e)
            _UserChangedFolder = False
        End If
    End Sub

    ''' <summary>
    ''' With AutoRename on, drives and '..' cannot be renamed; the edit is cancelled before
    ''' BeforeLabelEdit is raised, so handlers see CancelEdit already True.
    ''' </summary>
    Protected Overrides Sub OnBeforeLabelEdit(ByVal e As System.Windows.Forms.LabelEditEventArgs)
        If m_bAutoRename Then
            Dim fi As FileListItem = DirectCast(MyBase.Items(e.Item), FileListItem)
            If fi.Type = FileListItem.ItemTypes.Drive Or _
             fi.Type = FileListItem.ItemTypes.FolderUp Then
                e.CancelEdit = True
            End If
        End If
        RaiseEvent BeforeLabelEdit(Me, e)
    End Sub

    Protected Overrides Sub OnAfterLabelEdit(ByVal e As System.Windows.Forms.LabelEditEventArgs)

        ' Without AutoRename the event is only passed on.
        If m_bAutoRename Then
            ' Label is Nothing when the edit is cancelled; the method then returns without raising
            ' AfterLabelEdit.
            If e.Label Is Nothing Then
                Exit Sub
            End If

            Dim fi As FileListItem = DirectCast(MyBase.Items(e.Item), FileListItem)
            Dim sOldPath As String = fi.FullName
            ' The new path is the item's ParentDir joined to the typed label with a backslash.
            Dim sNewPath As String = fi.ParentDir & "\" & e.Label

            ' Any failure, such as an existing target or an invalid name, cancels the edit, so the
            ' label reverts and ItemRenamed is not raised.
            Try
                If fi.Type = FileListItem.ItemTypes.File Then
                    File.Move(sOldPath, sNewPath)
                ElseIf fi.Type = FileListItem.ItemTypes.Folder Then
                    Directory.Move(sOldPath, sNewPath)
                End If

                ' Later activations and renames use the new path, a folder's with its trailing "\".
                If fi.Type = FileListItem.ItemTypes.Folder Then sNewPath &= "\"
                fi.m_FullName = sNewPath
                RaiseEvent ItemRenamed(Me, fi, sOldPath)
            Catch
                e.CancelEdit = True
            End Try
        End If
        RaiseEvent AfterLabelEdit(Me, e)
    End Sub

#End Region

#End Region

End Class
