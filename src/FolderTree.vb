' A Windows Forms TreeView that shows the shell's places (desktop, My Documents, My Computer,
' drives, Recycle Bin) or a chosen folder, drawing icons from the shell's system image list.
' UpdateFolderTree builds the root and its first level. MarkSubFolders gives each child a "?"
' placeholder when it holds anything listable, and OnBeforeExpand replaces that placeholder with
' real children through EnumFolders on first expansion, recording this in Scanned. The
' ShowSystemItems, ShowHiddenItems, ShowRecycleBin, IncludeFiles and RootFolder setters rebuild
' the whole tree when their value changes. Path selection walks the tree one part at a time and
' expands each level so it gets loaded, while m_bSuspendAfterSelect keeps intermediate selections
' from raising AfterSelect; with AutoRename on, label edits become directory, file or volume-label
' renames.
Imports System.Runtime.InteropServices
Imports System.IO

''' <summary>
''' Every node is expected to be a FolderTreeNode: the shadowing Nodes and SelectedNode members and
''' the event overrides cast to it without checks.
''' </summary>
<System.Drawing.ToolboxBitmap(GetType(FolderTree)), System.ComponentModel.DefaultEvent("AfterSelect")> Public Class FolderTree
    Inherits System.Windows.Forms.TreeView

    Private Enum TVITEM_state
        TVIS_SELECTED = &H2 'The item is selected.
        TVIS_CUT = &H4              'The item is in a cut-and-paste operation.
        TVIS_DROPHILITED = &H8      'The item is highlighted as a drop target.
        TVIS_BOLD = &H10            'The item is bold.
        TVIS_EXPANDED = &H20        'The item's child items are visible.
        TVIS_EXPANDEDONCE = &H40    'The item's child items have been expanded at least once.
        TVIS_OVERLAYMASK = &HF00    'The item's overlay image, if any, is stored in the highestfour bits of the state value. Use the INDEXTOOVERLAYMASK macro to set this value. 
        TVIS_STATEIMAGEMASK = &HF000
        TVIS_USERMASK = &HF000  'The item's state image, if any, is stored in the high-order fourbits of the state value. Use the INDEXTOSTATEIMAGEMASK macro to set this value. 
    End Enum
    Private Enum TVITEM_mask
        TVIF_TEXT = &H1 'The pszText member is valid or must be set.
        TVIF_IMAGE = &H2 'The iImage member is valid or must be set.
        TVIF_PARAM = &H4
        TVIF_STATE = &H8 'The state member is valid or must be set. For TVM_GETITEM, any or all attributes of the item can be retrieved. For TVM_INSERTITEM or TVM_SETITEM, only the attributes specified by the stateMask member of the TVITEMEX structure will be retrieved.
        TVIF_HANDLE = &H10 'The hItem member is valid or must be set.
        TVIF_SELECTEDIMAGE = &H20 'The iSelectedImage member is valid or must be set.
        TVIF_CHILDREN = &H40 'The cChildren member is valid or must be set.
        TVIF_DI_SETITEM = &H1000
    End Enum

    Private Structure TVITEM
        Friend mask As TVITEM_mask
        Friend hItem As Int32
        Friend state As TVITEM_state
        Friend stateMask As Int32
        Friend pszText As String
        Friend cchTextMax As Int32
        Friend iImage As Int32
        Friend iSelectedImage As Int32
        Friend cChildren As Int32
        Friend lParam As Int32
        Friend iIntegral As Int32
    End Structure

    Private Structure TVINSERTSTRUCT
        Friend hParent As Int32
        Friend hInsertAfter As Int32
        Friend item As TVITEM
    End Structure

    Private Const TVSIL_NORMAL As Integer = 0

    ''' <summary>
    ''' Tree-view message numbers are offsets from this base; TVM_SETIMAGELIST is the only one sent
    ''' in this class.
    ''' </summary>
    Private Const TV_FIRST As Integer = &H1100
    Private Const TVM_SETIMAGELIST As Integer = TV_FIRST + 9
    Private Const TVM_DELETEITEM As Integer = TV_FIRST + 1
    Private Const TVM_INSERTITEM As Integer = TV_FIRST + 50
    Private Const TVM_SETITEM As Integer = TV_FIRST + 63

    ''' <summary>
    ''' Folder icon indices into the system image list, used by CreateNodeI; the constructor
    ''' replaces these starting values with values from modGen.
    ''' </summary>
    Private _FolderIconIndex As Integer = 4
    Private _FolderIconSelectedIndex As Integer = 4
    ''' <summary>
    ''' Handle of the shell's system image list, set by TreeViewSetImageList.
    ''' </summary>
    Private _ILHandle As IntPtr
    ''' <summary>
    ''' When True, EnumFolders gives folders outside My Documents the shared folder icons from
    ''' CreateNodeI instead of querying the shell for each one, and the real name and icon are
    ''' fetched later by UpdateNode, either on selection or when a desktop.ini is seen.
    ''' </summary>
    Private _NoShellCheck As Boolean = False
    ''' <summary>
    ''' Prefix EnumFolders uses to pick which folders still get a per-folder shell query when
    ''' _NoShellCheck is on.
    ''' </summary>
    Private _MyDocumentsPath As String

    ''' <summary>
    ''' Values are OR'd straight into the SHGetFileInfo flags, where 0 asks for large icons and 1
    ''' for small ones.
    ''' </summary>
    Enum IconSize2Display
        Large = 0
        Small = 1
    End Enum
    ''' <summary>
    ''' Non-negative values are file-system items and drive kinds, and drive kinds start at 2, so a
    ''' test of Type &gt;= DriveRemovable means a drive. Negative values are shell places with no
    ''' ordinary path. UpdateFolderTree casts a drive's DriveType straight into this enum, so values
    ''' 2 to 6 must stay in step with it.
    ''' </summary>
    Enum NodeTypes
        Folder = 0
        File = 1
        DriveRemovable = 2
        DriveFixed = 3
        DriveRemote = 4
        DriveCDROM = 5
        DriveRamDisk = 6
        MyComputer = -2
        SystemFolder = -4
        NetWork = -3
        RecycleBin = -5
        Desktop = -1
    End Enum

    ''' <summary>
    ''' Order matters here: the folder icon indices and the My Documents path are read before the
    ''' first build, and the system image list is attached before any node is created so that image
    ''' indices point into it.
    ''' </summary>
    Public Sub New()
        _FolderIconIndex = modGen.GetFolderIconIndex(False)
        _FolderIconSelectedIndex = modGen.GetFolderIconIndex(True)
        _MyDocumentsPath = System.Environment.GetFolderPath( _
                            System.Environment.SpecialFolder.MyDocuments)

        TreeViewSetImageList()

        SuspendLayout()
        UpdateFolderTree()
        ResumeLayout(False)

    End Sub

#Region " Component Designer generated code "

    Private components As System.ComponentModel.IContainer

#End Region

    Delegate Sub BeforeLabelEditEventHandler(ByVal sender As Object, ByVal e As NodeLabelEditEventArgs)
    Delegate Sub AfterSelectEventHandler(ByVal sender As Object, ByVal e As AfterSelectEventArgs)
    Delegate Sub AfterLabelEditEventHandler(ByVal sender As Object, ByVal e As NodeLabelEditEventArgs)
    Delegate Sub ItemRenamedEventHandler(ByVal sender As Object, ByVal n As FolderTreeNode, _
                                             ByVal OldFilePath As String)

    ''' <summary>
    ''' These shadow the base TreeView events; the overrides below raise them instead of calling
    ''' MyBase, so handlers must attach to these.
    ''' </summary>
    Public Shadows Event AfterSelect As AfterSelectEventHandler
    Public Shadows Event ItemRenamed As ItemRenamedEventHandler
    Public Shadows Event BeforeLabelEdit As BeforeLabelEditEventHandler
    Public Shadows Event AfterLabelEdit As AfterLabelEditEventHandler

    ''' <summary>
    ''' True while a path selection passes through intermediate nodes; OnAfterSelect raises nothing
    ''' during that time.
    ''' </summary>
    Private m_bSuspendAfterSelect As Boolean = False
    ''' <summary>
    ''' The RootFolder setter stores the three named roots in lowercase, so later exact comparisons
    ''' such as = "desktop" hold.
    ''' </summary>
    Private m_RootFolder As String = "desktop"
    Private m_IconSize As IconSize2Display = IconSize2Display.Small
    Private m_bShowFiles As Boolean = False
    Private m_bShowSystem As Boolean = True
    Private m_bShowHidden As Boolean = True
    Private m_bShowRBin As Boolean = True
    ''' <summary>
    ''' Search pattern appended to each folder path for FindFirstFile.
    ''' </summary>
    Private m_Filter As String = "*.*"
    ''' <summary>
    ''' Attribute bits an entry must carry to be listed. Directory limits the listing to folders,
    ''' while 0 lets every entry through because (attr And 0) = 0.
    ''' </summary>
    Private m_EnumFileAtrr As FileAttributes = FileAttributes.Directory
    ''' <summary>
    ''' Flag shared by the recursive NodeFrom*Int searches; once it is set, outer levels stop
    ''' looking and return the handle that was found.
    ''' </summary>
    Private m_NodeFound As Boolean = False
    ''' <summary>
    ''' When True, label edits rename the item on disk or change the drive's volume label.
    ''' </summary>
    Private m_bAutoRename As Boolean = False

    <System.ComponentModel.Category("FolderTree"), System.ComponentModel.DefaultValue(GetType(Boolean), "False")> _
    Public Property AutoRename() As Boolean
        Get
            Return m_bAutoRename
        End Get
        Set(ByVal Value As Boolean)
            m_bAutoRename = Value
        End Set
    End Property
    Public ReadOnly Property ImageList() As ImageList
        Get
            Return MyBase.ImageList
        End Get
    End Property

    Public Shadows ReadOnly Property Nodes(ByVal Index As Integer) As FolderTreeNode
        Get
            Return CType(MyBase.Nodes(Index), FolderTreeNode)
        End Get
    End Property

    ''' <summary>
    ''' A new collection is built on every read, holding the root-level nodes; each must be a
    ''' FolderTreeNode or the loop's cast fails.
    ''' </summary>
    <System.ComponentModel.BrowsableAttribute(False)> Public Shadows ReadOnly Property Nodes() As FolderTreeNodeCollection
        Get
            Dim tNC As New FolderTreeNodeCollection
            Dim tN As FolderTreeNode
            For Each tN In MyBase.Nodes
                tNC.Add(tN)
            Next
            Return tNC
        End Get
    End Property

    <System.ComponentModel.CategoryAttribute("FolderTree"), _
     System.ComponentModel.DefaultValueAttribute(GetType(Boolean), "True"), _
     System.ComponentModel.DescriptionAttribute( _
        "Set this value to 'True' to include system folders and files.")> _
    Public Property ShowSystemItems() As Boolean
        Get
            Return m_bShowSystem
        End Get
        Set(ByVal Value As Boolean)
            If m_bShowSystem = Value Then Exit Property
            m_bShowSystem = Value
            UpdateFolderTree()
        End Set
    End Property

    ''' <summary>
    ''' Falls back to the root node when nothing is selected, so callers get a node whenever the
    ''' tree has one.
    ''' </summary>
    <System.ComponentModel.BrowsableAttribute(False)> Public Shadows ReadOnly Property SelectedNode() As FolderTreeNode
        Get
            Dim tn As FolderTreeNode
            tn = CType(MyBase.SelectedNode, FolderTreeNode)
            If tn Is Nothing Then tn = CType(MyBase.Nodes(0), FolderTreeNode)
            Return tn
        End Get
    End Property

    <System.ComponentModel.CategoryAttribute("FolderTree"), _
    System.ComponentModel.BrowsableAttribute(True), _
    System.ComponentModel.DefaultValueAttribute(GetType(Boolean), "True")> _
    Public Property ShowRecycleBin() As Boolean
        Get
            Return Me.m_bShowRBin
        End Get
        Set(ByVal Value As Boolean)
            If Value = Me.m_bShowRBin Then Exit Property
            Me.m_bShowRBin = Value
            UpdateFolderTree()
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("FolderTree"), _
     System.ComponentModel.DefaultValueAttribute(GetType(Boolean), "True"), _
     System.ComponentModel.DescriptionAttribute( _
        "Set this value to 'True' to include hidden folders and files.")> _
    Public Property ShowHiddenItems() As Boolean
        Get
            Return Me.m_bShowHidden
        End Get
        Set(ByVal Value As Boolean)
            If Me.m_bShowHidden = Value Then Exit Property
            Me.m_bShowHidden = Value
            UpdateFolderTree()
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("FolderTree"), _
     System.ComponentModel.BrowsableAttribute(False)> _
    Public ReadOnly Property SelectedDrive() As DriveInfo.Drive
        Get
            Dim SelNode As FolderTreeNode = CType(MyBase.SelectedNode, FolderTreeNode)

            ' Only folder and drive nodes, where the type is 2 or above, map to a drive, using the
            ' first character of FilePath. Other types return Nothing.
            If SelNode.Type = NodeTypes.Folder _
                Or SelNode.Type >= NodeTypes.DriveRemovable Then
                Return (Drives(SelNode.FilePath.Chars(0)))
            Else
                Return Nothing
            End If
        End Get
    End Property

    <System.ComponentModel.DescriptionAttribute("When set to 'True', folders will have " & _
        "both subfolders and files listed under them."), _
    System.ComponentModel.CategoryAttribute("FolderTree"), _
    System.ComponentModel.DefaultValueAttribute(GetType(Boolean), "False")> _
    Public Property IncludeFiles() As Boolean
        Get
            Return m_bShowFiles
        End Get

        Set(ByVal Value As Boolean)

            If Value <> m_bShowFiles Then
                m_bShowFiles = Value
                If m_bShowFiles Then
                    ' With 0, the attribute test in EnumFolders and MarkSubFolders passes for
                    ' files as well as folders.
                    m_EnumFileAtrr = 0
                Else
                    m_EnumFileAtrr = FileAttributes.Directory
                End If

                UpdateFolderTree()
            End If
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("FolderTree"), _
     System.ComponentModel.DescriptionAttribute( _
        "Use 'desktop','My Computer' or any other file system folder. i.e. 'c:\newfolder'."), _
     System.ComponentModel.DefaultValueAttribute(GetType(String), "desktop")> _
    Public Property RootFolder() As String
        Get
            Return m_RootFolder
        End Get
        Set(ByVal Value As String)
            Dim NewPath As String = ""
            ' Named roots are matched regardless of case and stored in lowercase. Any other value
            ' is taken as a path, and a bare drive such as "D:" becomes "D:\" so it names the
            ' drive root. An empty value leaves NewPath empty, and nothing changes.
            Select Case Value.ToLower
                Case "desktop", "my computer", "my documents"
                    NewPath = Value.ToLower
                Case Else
                    If Value.EndsWith(":") Then Value &= "\"
                    NewPath = Value
            End Select
            If NewPath = "" Then Exit Property
            m_RootFolder = NewPath
            UpdateFolderTree()
            ' Selecting the new root raises AfterSelect for it, because m_bSuspendAfterSelect is
            ' not set here.
            If Not MyBase.Nodes(0) Is Nothing Then MyBase.SelectedNode = MyBase.Nodes(0)
        End Set
    End Property

    <System.ComponentModel.DefaultValue(GetType(IconSize2Display), "Small"), _
    System.ComponentModel.CategoryAttribute("FolderTree")> Public Property IconSize() As _
    IconSize2Display
        Get
            Return m_IconSize
        End Get
        Set(ByVal Value As IconSize2Display)
            If Value = m_IconSize Then Return
            m_IconSize = Value
            ' Small icons also set Indent to 0; Large leaves Indent as it was.
            If Value = IconSize2Display.Small Then
                MyBase.ItemHeight = 18
                MyBase.Indent = 0
            Else
                MyBase.ItemHeight = 34
            End If
            MyBase.Update()
            MyBase.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Resolves a special folder to a PIDL and reads its path into a MAX_PATH buffer filled with
    ''' spaces. It then asks the shell twice: first for the closed icon index and the display name,
    ''' then with SHGFI_OPENICON for the icon shown when the node is selected. The PIDL is freed
    ''' only after both queries.
    ''' </summary>
    Public Function CreateNode(ByVal CSIDL As CSIDLs, ByVal FolderType As NodeTypes) As _
                        FolderTreeNode
        Dim iIcon, iIconSel, SpecialPIDL As Integer
        Dim SHFI As SHFILEINFO
        Dim Flags As Integer = SHGFI_PIDL Or CInt(Me.m_IconSize) _
                                Or SHGFI_SYSICONINDEX Or SHGFI_DISPLAYNAME

        Dim FilePath As String = New String(" "c, MAX_PATH)
        SHGetSpecialFolderLocation(0, CSIDL, SpecialPIDL)
        SHGetPathFromIDList(SpecialPIDL, FilePath)
        SHGetFileInfo(SpecialPIDL, 0, SHFI, 352, Flags)

        iIcon = SHFI.iIcon 'Store the closed icon index
        FilePath = FilePath.Trim
        ' The buffer was padded with spaces and the returned path ends in a null, so both kinds of
        ' padding are stripped.
        FilePath = FilePath.Trim(Chr(0))

        Flags = Flags Or SHGFI_OPENICON
        SHGetFileInfo(SpecialPIDL, 0, SHFI, 352, Flags)

        iIconSel = SHFI.iIcon
        CoTaskMemFree(SpecialPIDL)
        ' Virtual folders such as My Computer have no file-system path, so the buffer comes back
        ' blank and the display name becomes the node's FilePath. The Text check in OnBeforeExpand
        ' depends on this.
        If FilePath = "" Then FilePath = SHFI.szDisplayName

        Return New FolderTreeNode(SHFI.szDisplayName, FilePath, _
            iIcon, iIconSel, FolderType)

    End Function
    ''' <summary>
    ''' Builds a folder node without any shell call, using the cached folder icons, with the file
    ''' name as the text as given.
    ''' </summary>
    Private Function CreateNodeI(ByVal FileName As String, ByVal FullPath As String) As _
                    FolderTreeNode
        Return New FolderTreeNode(FileName, FullPath, _
                        _FolderIconIndex, _FolderIconSelectedIndex, NodeTypes.Folder)
    End Function
    ''' <summary>
    ''' Re-reads the display name and both icons for the node's path and writes only the values that
    ''' differ; an empty display name keeps the current text.
    ''' </summary>
    Public Sub UpdateNode(ByVal n As FolderTreeNode)


        Dim iIcon, iIconSel As Integer
        Dim SHFI As SHFILEINFO
        Dim FilePath As String = n.FilePath
        Dim Flags As Integer = CInt(Me.m_IconSize) _
                                Or SHGFI_SYSICONINDEX Or SHGFI_DISPLAYNAME

        SHGetFileInfo(FilePath, 0, SHFI, 352, Flags)

        iIcon = SHFI.iIcon 'Store the closed icon index
        Flags = Flags Or SHGFI_OPENICON
        SHGetFileInfo(FilePath, 0, SHFI, 352, Flags)
        iIconSel = SHFI.iIcon

        If n.Text <> SHFI.szDisplayName AndAlso SHFI.szDisplayName <> "" Then n.Text = SHFI.szDisplayName
        If n.ImageIndex <> iIcon Then n.ImageIndex = iIcon
        If n.SelectedImageIndex <> iIconSel Then n.SelectedImageIndex = iIconSel

    End Sub
    ''' <summary>
    ''' Works like the CSIDL overload but takes a path: two shell queries give the closed and open
    ''' icon indices. It passes NodeTypes.Folder whatever the path names, and UpdateFolderTree sets
    ''' the drive type afterwards for drive nodes.
    ''' </summary>
    Public Function CreateNode(ByVal FilePath As String) As FolderTreeNode
        Dim iIcon, iIconSel As Integer
        Dim SHFI As SHFILEINFO

        Dim Flags As Integer = CInt(Me.m_IconSize) _
                                Or SHGFI_SYSICONINDEX Or SHGFI_DISPLAYNAME
        SHGetFileInfo(FilePath, 0, SHFI, 352, Flags)

        iIcon = SHFI.iIcon 'Store the closed icon index

        Flags = Flags Or SHGFI_OPENICON
        SHGetFileInfo(FilePath, 0, SHFI, 352, Flags)

        iIconSel = SHFI.iIcon

        Return New FolderTreeNode(SHFI.szDisplayName, FilePath, _
                                 iIcon, iIconSel, NodeTypes.Folder)


    End Function

    Public Sub Refresh(ByVal ThisNode As FolderTreeNode)
        Dim cn As FolderTreeNode
        Dim WasExpanded As Boolean
        ' The desktop and My Computer cannot be refilled by folder enumeration, so the whole tree
        ' is rebuilt. The desktop root is typed Folder, so it is known by its place.
        If ThisNode.Type = NodeTypes.MyComputer Or ThisNode.Type = NodeTypes.Desktop Or _
            (ThisNode Is MyBase.Nodes(0) And m_RootFolder = "desktop") Then
            UpdateFolderTree()
            Exit Sub
        End If
        ' A folder deleted on disk is dropped from the tree instead of being refilled.
        If Not System.IO.Directory.Exists(ThisNode.FilePath) Then
            ThisNode.Remove()
            Exit Sub
        End If
        WasExpanded = ThisNode.IsExpanded
        ' The node is collapsed and cleared before refilling. Scanned is set before the optional
        ' re-expand so that OnBeforeExpand does not list the folder a second time and duplicate
        ' its children.
        ThisNode.Collapse()
        ThisNode.Nodes.Clear()
        EnumFolders(ThisNode)
        ThisNode.Scanned = True
        For Each cn In ThisNode.Nodes
            MarkSubFolders(cn)
        Next
        If WasExpanded Then ThisNode.Expand()
    End Sub

    ''' <summary>
    ''' An index outside the root-level nodes throws inside the Try, and the function returns False.
    ''' </summary>
    Public Function SelectNodeFromIndex(ByVal Index As Integer) As Boolean

        Try
            MyBase.SelectedNode = MyBase.Nodes(Index)
            MyBase.Nodes(Index).EnsureVisible()
            Return True
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Walks from the root down, matching each growing path prefix against node FilePaths, and
    ''' selects and expands each match so OnBeforeExpand loads the next level. For example, with the
    ''' desktop root, "C:\Windows\System32" splits into C:, Windows and System32. The search looks
    ''' for "C:" (matched to "C:\" in NodeFromFilePathInt), then "C:\Windows", then
    ''' "C:\Windows\System32". When a part has no node, the function returns False and reselects the
    ''' last matched node.
    ''' </summary>
    Public Function SelectNodeFromFilePath(ByVal FilePath As String) As Boolean
        Dim tn, PrNode As System.Windows.Forms.TreeNode
        Dim PathParts() As String
        Dim PN As String
        Dim RootDir As Integer
        Dim i As Integer
        Dim FilePathX As String = FilePath

        ' Intermediate selections raise no AfterSelect, and the tree is not redrawn until
        ' EndUpdate.
        Cursor = System.Windows.Forms.Cursors.WaitCursor
        m_bSuspendAfterSelect = True
        MyBase.BeginUpdate()

        ' A trailing backslash would leave an empty last part after Split.
        If FilePathX.EndsWith("\") Then FilePathX = FilePathX.Substring(0, FilePathX.Length - 1)

        PathParts = FilePathX.Split("\"c)
        If m_RootFolder.ToLower() = "desktop" Then
            ' My Computer is found by its type, as its display name differs by language.
            For Each PrNode In MyBase.Nodes(0).Nodes
                If CType(PrNode, FolderTreeNode).Type = NodeTypes.MyComputer Then Exit For
            Next

        ElseIf m_RootFolder.ToLower() = "my computer" Then
            PrNode = MyBase.Nodes(0)
        Else
            'Check if the FilePath is a child of rootfolder
            If Not FilePath.ToLower.StartsWith(m_RootFolder.ToLower) Then
                m_bSuspendAfterSelect = False
                Cursor = System.Windows.Forms.Cursors.Default
                MyBase.EndUpdate()
                Return False
            Else
                PrNode = MyBase.Nodes(0)
                ' The walk starts at the first part below the root folder, which is the second
                ' part for a drive root.
                RootDir = m_RootFolder.TrimEnd("\"c).Split("\"c).Length
                ' For root "C:\Data" and path "C:\Data\A\B", RootDir is 2 and PN starts as
                ' "C:\Data\", so the walk tries "C:\Data\A" and then "C:\Data\A\B".
                PN = String.Join("\", PathParts, 0, RootDir) & "\"
            End If
        End If

        ' Asking for "My Computer" itself selects the node found above, with AfterSelect allowed.
        If FilePathX.ToLower = "my computer" Then
            m_bSuspendAfterSelect = False
            MyBase.SelectedNode = PrNode
            Cursor = System.Windows.Forms.Cursors.Default
            MyBase.EndUpdate()
            Return True
        End If
        ' For the desktop and My Computer roots, RootDir stays 0 and PN starts as Nothing, which
        ' &= treats as empty, so the walk begins at the drive part.
        For i = RootDir To PathParts.GetUpperBound(0)
            PN &= PathParts(i)
            tn = System.Windows.Forms.TreeNode.FromHandle(Me, NodeFromFilePath(PrNode, PN))
            If tn Is Nothing Then
                MyBase.SelectedNode = Nothing
                m_bSuspendAfterSelect = False
                MyBase.SelectedNode = PrNode
                Cursor = System.Windows.Forms.Cursors.Default
                MyBase.EndUpdate()
                Return False
            Else
                MyBase.SelectedNode = tn
                tn.Expand()
                PrNode = tn
                PN &= "\"
            End If
        Next

        Cursor = System.Windows.Forms.Cursors.Default
        If Not PrNode Is Nothing Then
            ' Clearing the selection first makes the final assignment a real change, so
            ' AfterSelect fires for the target even if it was already selected. The flag is
            ' cleared between the two assignments, so only the second one raises the event.
            MyBase.SelectedNode = Nothing
            m_bSuspendAfterSelect = False
            MyBase.SelectedNode = PrNode
            PrNode.Expand()
            PrNode.EnsureVisible()
            MyBase.SelectedNode.Expand()
            MyBase.EndUpdate()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Follows the same walk as SelectNodeFromFilePath but matches TreeNode.FullPath, the chain of
    ''' node texts joined by the separator, such as "Desktop\My Computer\Data (C:)\Temp". Part 0
    ''' must be the root's text, checked with a case-sensitive StartsWith, while each deeper match
    ''' ignores case.
    ''' </summary>
    Public Function SelectNodeFromFullPath(ByVal FullPath As String) As Boolean

        Dim tn, PrNode As System.Windows.Forms.TreeNode
        Dim PathParts() As String
        Dim PN As String
        Dim i As Integer

        Cursor = System.Windows.Forms.Cursors.WaitCursor
        m_bSuspendAfterSelect = True
        MyBase.BeginUpdate()

        If FullPath.EndsWith("\") Then FullPath = FullPath.Substring(0, FullPath.Length - 1)

        PathParts = FullPath.Split("\"c)

        'Get the root drive
        PrNode = MyBase.Nodes(0)
        PN = PrNode.FullPath & "\"
        If Not FullPath.StartsWith(PN) Then
            Cursor = System.Windows.Forms.Cursors.Default
            m_bSuspendAfterSelect = False
            MyBase.EndUpdate()
            Return False
        End If

        For i = 1 To PathParts.GetUpperBound(0)
            PN &= PathParts(i)
            tn = System.Windows.Forms.TreeNode.FromHandle(Me, NodeFromFullPath(PrNode, PN))
            If tn Is Nothing Then
                Cursor = System.Windows.Forms.Cursors.Default
                MyBase.SelectedNode = Nothing
                m_bSuspendAfterSelect = False
                MyBase.SelectedNode = PrNode
                MyBase.EndUpdate()
                Return False
            Else
                MyBase.SelectedNode = tn
                tn.Expand()
                PrNode = tn
                PN &= "\"
            End If
        Next

        Cursor = System.Windows.Forms.Cursors.Default
        If Not PrNode Is Nothing Then
            MyBase.SelectedNode = Nothing
            m_bSuspendAfterSelect = False
            MyBase.SelectedNode = PrNode
            PrNode.Expand()
            PrNode.EnsureVisible()
            MyBase.EndUpdate()
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' A trailing backslash is dropped before the search. A drive root such as "C:\" becomes "C:"
    ''' and gets the backslash back inside NodeFromFilePathInt, so both spellings find the drive
    ''' node. Only nodes already loaded below SearchIn are searched.
    ''' </summary>
    Public Function GetNodeFromFilePath(ByVal SearchIn As FolderTreeNode, ByVal FilePath As String) As FolderTreeNode
        Return CType(TreeNode.FromHandle(Me, NodeFromFilePath(SearchIn, FilePath.TrimEnd("\"c))), FolderTreeNode)
    End Function

    Public Function GetNodeFromFullPath(ByVal SearchIn As FolderTreeNode, ByVal FullPath As String) As FolderTreeNode
        Return CType(TreeNode.FromHandle(Me, NodeFromFullPath(SearchIn, FullPath)), FolderTreeNode)
    End Function

    ''' <summary>
    ''' Rebuilds the tree from nothing: it picks the root node from RootFolder, adds drives under My
    ''' Computer for the desktop and My Computer roots, and adds the Recycle Bin for the desktop. It
    ''' then lists the root's own file-system contents, gives each non-file child a placeholder if
    ''' it has contents, and finally adds and expands the root. Expanded states and the selection
    ''' are lost.
    ''' </summary>
    Public Sub UpdateFolderTree()
        Dim tN, Drives, Papa As FolderTreeNode
        Dim dr As DriveInfo.Drive
        Dim DInfo As DirectoryInfo
        Dim cn As FolderTreeNode

        MyBase.Nodes.Clear()
        Select Case Me.m_RootFolder.ToLower
            Case "desktop"
                'Create the desktop in the tree
                Papa = CreateNode(CSIDLs.CSIDL_DESKTOP, NodeTypes.Folder)
                Papa.m_NodeType = NodeTypes.Folder
                'Create the 'My Document' folder
                Papa.Nodes.Add(CreateNode(CSIDLs.CSIDL_PERSONAL, NodeTypes.Folder))
                'Create My Computer
                Drives = CreateNode(CSIDLs.CSIDL_DRIVES, NodeTypes.MyComputer)
                Papa.Nodes.Add(Drives)
            Case "my computer"
                Drives = CreateNode(CSIDLs.CSIDL_DRIVES, NodeTypes.MyComputer)
                Papa = Drives
            Case "my documents"
                Drives = CreateNode(CSIDLs.CSIDL_PERSONAL, NodeTypes.SystemFolder)
                Papa = Drives
            Case Else
                Papa = CreateNode(m_RootFolder)
                Papa.Text = m_RootFolder
        End Select

        If m_RootFolder = "desktop" Or m_RootFolder = "my computer" Then
            For i As Integer = 0 To modGen.Drives.Count - 1 'Add the Drives to My Computer
                dr = modGen.Drives(i)
                tN = CreateNode(dr.DriveLetter & ":\")
                ' DriveType is cast straight into NodeTypes, which relies on the numbers for drive
                ' kinds matching.
                tN.m_NodeType = CType(dr.DriveType, NodeTypes)
                Drives.Nodes.Add(tN)
                ' Only ready drives are read, so an empty removable drive is not touched;
                ' encrypted drive roots are drawn blue, like encrypted folders in EnumFolders.
                If dr.DriveIsReady Then
                    DInfo = New DirectoryInfo(dr.DriveLetter & ":\")
                    If (DInfo.Attributes And FileAttributes.Encrypted) = FileAttributes.Encrypted Then tN.ForeColor = Color.Blue
                End If
            Next

        End If
        If m_RootFolder = "desktop" And m_bShowRBin Then
            'Add the 'RecycleBin' folder
            Papa.Nodes.Add(CreateNode(CSIDLs.CSIDL_BITBUCKET, NodeTypes.RecycleBin))
        End If

        ' For the desktop root, this lists the desktop's own folders after the shell items added
        ' above.
        EnumFolders(Papa)

        For Each cn In Papa.Nodes
            If cn.Type <> NodeTypes.File Then MarkSubFolders(cn)
        Next

        ' A drive root shows its volume label followed by the upper-case letter, for example "Data
        ' (C)".
        If m_RootFolder.EndsWith(":\") Then
            Papa.Text = modGen.Drives(m_RootFolder.Chars(0)).VolumeLabel & " (" & m_RootFolder.ToUpper.Chars(0) & ")"
        End If
        MyBase.Nodes.Add(Papa)
        ' Scanned is set before Expand so OnBeforeExpand does not list the root again.
        Papa.Scanned = True
        Papa.Expand()
    End Sub
    ''' <summary>
    ''' OldPath is the text path of the parent including its trailing "\". For example, "Desktop\My
    ''' Computer\Data (C:)\Old" gives "Desktop\My Computer\Data (C:)\", to which the new label is
    ''' appended for reselection. The move takes the current name on disk from n.FilePath, as the
    ''' text may be a display name.
    ''' </summary>
    Private Function RenameItem(ByRef n As FolderTreeNode, ByVal NewLabel As String) As Boolean
        Dim bFailed As Boolean
        Dim ParentPath As String
        Dim OldLabel As String = n.Text, OldPath As String
        OldPath = n.FullPath.Substring(0, n.FullPath.LastIndexOf("\") + 1)

        Select Case n.Type
            Case NodeTypes.Folder
                Try
                    ParentPath = New DirectoryInfo(n.FilePath).Parent.FullName
                    If Not ParentPath.EndsWith("\") Then ParentPath &= "\"
                    System.IO.Directory.Move(ParentPath & NameFromPath(n.FilePath), ParentPath & NewLabel)
                    ' Directly under the root folder, the node is updated in place. Elsewhere the
                    ' parent is rebuilt and the renamed node is found again by its text path, and
                    ' handed back in n.
                    If ParentPath <> Me.Nodes(0).FilePath & "\" Then
                        Me.Refresh(n.Parent)
                        Me.SelectNodeFromFullPath(OldPath & NewLabel)
                        n = Me.SelectedNode
                    Else
                        n.Text = NewLabel
                        n.m_FilePath = ParentPath & NewLabel
                        Me.Refresh(n)
                    End If
                Catch
                    bFailed = True
                End Try
            Case NodeTypes.File
                Try
                    ParentPath = New FileInfo(n.FilePath).DirectoryName
                    If Not ParentPath.EndsWith("\") Then ParentPath &= "\"
                    System.IO.File.Move(ParentPath & NameFromPath(n.FilePath), ParentPath & NewLabel)
                    n.Text = NewLabel
                    n.m_FilePath = ParentPath & NewLabel
                    ' The node keeps its place in the tree, and reselecting by the new text path
                    ' moves the selection to it.
                    Me.SelectNodeFromFullPath(OldPath & NewLabel)
                Catch
                    bFailed = True
                End Try
            Case NodeTypes.DriveFixed, NodeTypes.DriveRemovable
                Try
                    ' The label is read back after Refresh, and a mismatch counts as a failure, so
                    ' a change the system did not apply is reported as one.
                    Drives(n.FilePath.Chars(0)).VolumeLabel = NewLabel
                    n.Text = NewLabel & " (" & n.FilePath.Chars(0) & ":)"
                    Drives(n.FilePath.Chars(0)).Refresh()
                    If Drives(n.FilePath.Chars(0)).VolumeLabel <> NewLabel Then bFailed = True
                Catch
                    bFailed = True
                End Try
        End Select

        ' Any failure restores the old text. Types outside the three cases match nothing and
        ' return True; OnBeforeLabelEdit cancels edits for those types while AutoRename is on.
        If bFailed Then
            n.Text = OldLabel
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' With SHGFI_SYSICONINDEX and no file, the shell returns the handle of its system image list
    ''' at the chosen icon size. Sending that handle with TVM_SETIMAGELIST lets each iIcon from
    ''' SHGetFileInfo serve directly as a node image index.
    ''' </summary>
    Private Sub TreeViewSetImageList()
        If _ILHandle.ToInt32 > 0 Then
            'No need to call ImageList_Destroy because the .NET framework will call it when the 
            'Image List object it provides is disposed.
        End If

        Dim shfi As SHFILEINFO
        Dim hWnd As IntPtr

        _ILHandle = SHGetFileInfoI("", 0, shfi, 352, SHGFI_SYSICONINDEX Or CInt(m_IconSize))

        ' Reading Handle creates the control's window if it does not exist yet, which the message
        ' needs.
        hWnd = MyBase.Handle

        SendMessage(hWnd.ToInt32, TVM_SETIMAGELIST, TVSIL_NORMAL, _ILHandle)
    End Sub


    ''' <summary>
    ''' Adds a single "?" child when the node's folder holds at least one entry that EnumFolders
    ''' would list, so the tree shows an expand button without listing the folder. Drives that are
    ''' not ready are skipped, as are nodes with no path.
    ''' </summary>
    Private Sub MarkSubFolders(ByVal n As FolderTreeNode)

        If n.Type >= NodeTypes.DriveRemovable Then If Drives(n.FilePath.Chars(0)).DriveIsReady = False Then Exit Sub

        Dim FilePath As String = n.FilePath
        If FilePath = "" Then Exit Sub

        If Not FilePath.EndsWith("\") Then FilePath &= "\"

        Dim FindHandle As Integer
        Dim lNoHidden, lNoSystem As Integer
        Dim bMarked As Boolean

        lNoSystem = 4 'FILE_ATTRIBUTE_SYSTEM
        lNoHidden = FILE_ATTRIBUTE_HIDDEN  '= 2

        ' When hidden items are excluded, lNoHidden is 2, and (attr And 2) <> 2 rejects hidden
        ' entries. When they are shown, lNoHidden is -1, which (attr And 2) can never equal, so
        ' nothing is rejected. lNoSystem works the same way on the system bit.
        If m_bShowHidden Then lNoHidden = -1
        If m_bShowSystem Then lNoSystem = -1

        Dim findData As WIN32_FIND_DATA

        ' FindFirstFile returns -1 when nothing matches, and the > 0 test rejects that.
        FindHandle = FindFirstFile(FilePath & m_Filter, findData)

        If FindHandle > 0 Then
            Do
                ' Names starting with a dot, including "." and "..", are never counted.
                If (findData.dwFileAttributes And m_EnumFileAtrr) = m_EnumFileAtrr _
                    AndAlso (findData.dwFileAttributes And FILE_ATTRIBUTE_HIDDEN) _
                    <> lNoHidden AndAlso (findData.dwFileAttributes And 4) <> lNoSystem _
                    AndAlso Not findData.cFileName.StartsWith(".") Then
                    ' Files and folders both mark the node, and the search stops at the first
                    ' match.
                    If (findData.dwFileAttributes And FILE_ATTRIBUTE_DIRECTORY) _
                                            <> FILE_ATTRIBUTE_DIRECTORY Then bMarked = True : Exit Do
                    bMarked = True

                    Exit Do
                End If

            Loop Until FindNextFile(FindHandle, findData) = 0

            FindHandle = FindClose(FindHandle)
            If bMarked Then n.Nodes.Add(New FolderTreeNode("?"))
        End If
    End Sub

    ''' <summary>
    ''' Lists the entries of a node's folder that pass the same filters as MarkSubFolders, adding
    ''' folders as they are found and files in a second pass, so every file comes after every
    ''' folder. Files are buffered in Values, which starts with 11 slots and grows by 10: the 12th
    ''' file makes counter 11, above the upper bound of 10, so Values is resized to 0..20.
    ''' </summary>
    Private Sub EnumFolders(ByVal n As FolderTreeNode)
        'Enumerate the contents of a directory
        Dim FilePath As String = n.FilePath
        If FilePath = "" Then Exit Sub
        If Not FilePath.EndsWith("\") Then FilePath &= "\"
        Dim FindHandle As Integer
        Dim Values() As String
        Dim counter As Integer
        Dim FileName As String
        Dim lNoHidden, lNoSystem As Integer
        Dim tN As FolderTreeNode

        lNoSystem = 4 'FILE_ATTRIBUTE_SYSTEM
        lNoHidden = FILE_ATTRIBUTE_HIDDEN  '= 2
        If m_bShowHidden Then lNoHidden = -1
        If m_bShowSystem Then lNoSystem = -1

        Dim findData As WIN32_FIND_DATA

        FindHandle = FindFirstFile(FilePath & m_Filter, findData)

        ReDim Values(10)
        counter = -1

        If FindHandle > 0 Then

            Do

                ' With _NoShellCheck, a desktop.ini in the folder causes the parent node's name
                ' and icons to be re-read from the shell.
                If _NoShellCheck AndAlso findData.cFileName.Trim.ToLower = "desktop.ini" Then _
                    UpdateNode(n)

                If (findData.dwFileAttributes And m_EnumFileAtrr) = m_EnumFileAtrr _
                    AndAlso (findData.dwFileAttributes And FILE_ATTRIBUTE_HIDDEN) <> lNoHidden _
                    AndAlso (findData.dwFileAttributes And 4) <> lNoSystem AndAlso Not _
                    findData.cFileName.StartsWith(".") Then

                    'Have we got a Directory?
                    FileName = findData.cFileName.Trim
                    If (findData.dwFileAttributes And FILE_ATTRIBUTE_DIRECTORY) <> FILE_ATTRIBUTE_DIRECTORY Then

                        counter += 1
                        If counter > Values.GetUpperBound(0) Then ReDim Preserve Values(Values.GetUpperBound(0) _
                            + 10)
                        Values(counter) = FilePath & FileName
                        ' Skips folder-node creation; the file is added after the loop.
                        GoTo Start
                    End If

                    If Not _NoShellCheck Then
                        tN = CreateNode(FilePath & FileName)
                    Else
                        ' Inside My Documents, the shell is still queried for each folder.
                        If Not (FilePath & FileName).StartsWith(_MyDocumentsPath) Then
                            tN = CreateNodeI(FileName, FilePath & FileName)
                        Else
                            tN = CreateNode(FilePath & FileName)
                        End If
                    End If

                    If (findData.dwFileAttributes And FileAttributes.Encrypted) = FileAttributes.Encrypted Then _
                    tN.ForeColor = Color.Blue
                    n.Nodes.Add(tN)
                End If
Start:
            Loop Until FindNextFile(FindHandle, findData) = 0

            FindHandle = FindClose(FindHandle)
            For j As Integer = 0 To counter

                tN = CreateNode(Values(j))
                ' Files take the parent's colour, not their own encryption state.
                tN.ForeColor = n.ForeColor
                n.Nodes.Add(tN)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Calls Refresh on each direct child of Papa in turn.
    ''' </summary>
    Private Sub RefreshInt(ByVal Papa As FolderTreeNode)
        Dim cn As FolderTreeNode
        For Each cn In Papa.Nodes
            Me.Refresh(cn)
        Next
    End Sub


    ''' <summary>
    ''' Looks only at direct children, with an exact, case-sensitive match on FilePath.
    ''' </summary>
    Private Function NodeExists(ByVal Papa As FolderTreeNode, ByVal Key As String) As Boolean
        Dim n As FolderTreeNode
        For Each n In Papa.Nodes
            If n.FilePath = Key Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns the text before the last backslash: "C:\A\B" gives "C:\A", and a string with no
    ''' backslash comes back whole.
    ''' </summary>
    Private Function ParentFromPath(ByVal s As String) As String
        Dim i As Integer
        i = s.LastIndexOf("\"c)
        If i > -1 Then Return s.Substring(0, i)
        Return s
    End Function
    ''' <summary>
    ''' Returns the last backslash-separated part: "C:\A\B" gives "B", and a trailing backslash
    ''' gives an empty name.
    ''' </summary>
    Private Function NameFromPath(ByVal s As String) As String
        Dim Paths() As String
        Dim i As Integer
        Paths = s.Split("\"c)
        i = Paths.GetUpperBound(0)
        Return (Paths(i))
    End Function
    ''' <summary>
    ''' Resets the shared found flag, then searches depth-first below np; when nothing matches, the
    ''' result is the zero handle.
    ''' </summary>
    Private Function NodeFromFullPath(ByVal np As System.Windows.Forms.TreeNode, ByVal FUll As String) As IntPtr
        m_NodeFound = False
        Return NodeFromFullPathInt(np, FUll)
    End Function
    ''' <summary>
    ''' Compares each child's text path without regard to case and descends into any child that has
    ''' nodes. m_NodeFound lets a match deep down unwind every level, and the check on entry stops
    ''' further searching once it is set.
    ''' </summary>
    Private Function NodeFromFullPathInt(ByVal np As System.Windows.Forms.TreeNode, ByVal FUll As String) As IntPtr
        If m_NodeFound Then Exit Function

        Dim cn As System.Windows.Forms.TreeNode
        Dim hc As IntPtr

        For Each cn In np.Nodes
            If cn.FullPath.ToLower = FUll.ToLower Then
                m_NodeFound = True
                Return cn.Handle
            ElseIf cn.GetNodeCount(True) > 0 Then
                hc = NodeFromFullPathInt(cn, FUll)
                If m_NodeFound Then Return hc
            End If
        Next
    End Function

    Private Function NodeFromFilePath(ByVal np As System.Windows.Forms.TreeNode, ByVal FUll As String) As IntPtr
        m_NodeFound = False
        Return NodeFromFilePathInt(np, FUll)
    End Function
    ''' <summary>
    ''' Runs the same search on FilePath; a target ending in a colon gets a backslash, so "D:"
    ''' matches the drive node "D:\".
    ''' </summary>
    Private Function NodeFromFilePathInt(ByVal np As System.Windows.Forms.TreeNode, ByVal FUll As String) As IntPtr
        If m_NodeFound Then Exit Function
        Dim hc As IntPtr
        Dim n As IEnumerator = np.Nodes.GetEnumerator
        Dim cn As FolderTreeNode
        If FUll.EndsWith(":") Then FUll &= "\"
        While n.MoveNext
            cn = CType(n.Current, FolderTreeNode)

            If cn.FilePath.ToLower = FUll.ToLower Then
                m_NodeFound = True
                Return cn.Handle
            ElseIf cn.GetNodeCount(True) > 0 Then
                hc = NodeFromFilePathInt(cn, FUll)
                If m_NodeFound Then Return hc
            End If
        End While

    End Function
    ''' <summary>
    ''' Fills a node on its first expansion: it drops the "?" placeholder, lists the folder, and
    ''' marks each child that has contents, checking readiness first for drives. Scanned then
    ''' prevents repeat listings. Network nodes and nodes with no usable path are left alone.
    ''' </summary>
    Protected Overrides Sub OnBeforeExpand(ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
        Dim cn As FolderTreeNode
        Dim Papa As FolderTreeNode = CType(e.Node, FolderTreeNode)
        Dim tPath As String = Papa.FilePath


        If Papa.Type = NodeTypes.NetWork Then Exit Sub
        If tPath.Length <= 1 And Papa.Text <> "My Computer" Then Exit Sub
        Me.Cursor = Cursors.WaitCursor
        If Not Papa.Scanned Then
            If Papa.Nodes(0).Text = "?" Then Papa.Nodes.RemoveAt(0)
            EnumFolders(Papa)
            For Each cn In Papa.Nodes
                If cn.Type >= NodeTypes.DriveRemovable Then
                    If Drives(cn.FilePath.Chars(0)).DriveIsReady Then MarkSubFolders(cn)
                Else
                    MarkSubFolders(cn)
                End If
            Next
            Papa.Scanned = True
        End If

        Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Selections made during path walks raise nothing. With _NoShellCheck, a folder with no loaded
    ''' children gets its real name and icon from the shell when selected, since CreateNodeI gave it
    ''' the shared ones.
    ''' </summary>
    Protected Overrides Sub OnAfterSelect(ByVal e As System.Windows.Forms.TreeViewEventArgs)
        If m_bSuspendAfterSelect Then Exit Sub

        Dim Papa As FolderTreeNode = CType(e.Node, FolderTreeNode)
        Dim args As New AfterSelectEventArgs
        args.m_node = Papa

        If _NoShellCheck Then
            If Papa.GetNodeCount(True) = 0 And Papa.Type = NodeTypes.Folder Then UpdateNode(Papa)
        End If

        RaiseEvent AfterSelect(Me, args)

    End Sub

    ''' <summary>
    ''' With AutoRename on, only nodes that RenameItem can handle may be edited; edits on other
    ''' nodes are cancelled, and BeforeLabelEdit is not raised for them.
    ''' </summary>
    Protected Overrides Sub OnBeforeLabelEdit(ByVal e As System.Windows.Forms.NodeLabelEditEventArgs)
        If m_bAutoRename Then
            Select Case CType(e.Node, FolderTreeNode).Type
                Case NodeTypes.Folder, NodeTypes.File, NodeTypes.DriveRemovable, NodeTypes.DriveFixed
                Case Else
                    e.CancelEdit = True
            End Select
        End If

        If Not e.CancelEdit Then RaiseEvent BeforeLabelEdit(Me, e)
    End Sub

    Protected Overrides Sub OnAfterLabelEdit(ByVal e As System.Windows.Forms.NodeLabelEditEventArgs)
        If m_bAutoRename Then
            ' e.Label is Nothing when the edit was cancelled or left unchanged, and then no event
            ' is raised.
            If e.Label Is Nothing Then Exit Sub


            Dim n As FolderTreeNode = CType(e.Node, FolderTreeNode)
            ' The old path is saved before RenameItem, which may change n.FilePath or replace n
            ' with a new node.
            Dim s As String = n.FilePath
            ' Cancelling stops the TreeView from applying the typed text, because RenameItem sets
            ' the node text itself and restores the old text on failure.
            e.CancelEdit = True
            If RenameItem(n, e.Label) Then RaiseEvent ItemRenamed(Me, n, s)
            RaiseEvent AfterLabelEdit(Me, e)
        Else
            RaiseEvent AfterLabelEdit(Me, e)
        End If
    End Sub

End Class
