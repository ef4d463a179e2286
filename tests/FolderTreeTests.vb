''' <summary>
''' Checks a FolderTree built over the work folder from the Drives fixture, starting from the
''' desktop with its virtual folders. The tests cover loading children on first expand, the root and
''' display switches that rebuild the tree, and selecting and finding nodes by file path, display
''' path or index. They also cover refreshing nodes and renaming through label edits. EditedTree
''' plays a user's label edit so that BeforeLabelEdit and AfterLabelEdit run as they would in use.
''' </summary>
<TestFixture>
Public Class FolderTreeTests

    ''' <summary>A tree whose label edits can be made as the user makes them.</summary>
    Private Class EditedTree
        Inherits FolderTree
        Public Sub Edit(ByVal node As FolderTreeNode, ByVal label As String)
            ' A node can only enter edit mode when LabelEdit is on.
            LabelEdit = True
            node.BeginEdit()
            ' Pending messages are processed so that the edit box created by BeginEdit exists
            ' before its text is set.
            Application.DoEvents()
            For Each box In Controls.OfType(Of TextBox)()
                box.Text = label
            Next
            ' False commits the edit instead of cancelling it, and the second DoEvents lets the
            ' resulting label-edit events run.
            node.EndEdit(False)
            Application.DoEvents()
        End Sub
    End Class

    <TearDown>
    Public Sub CloseForms()
        Shown.CloseForms()
    End Sub

    <Test>
    Public Sub BuildsTheDesktopAndReadsAFolderOnItsFirstExpand()
        Dim tree = OnForm(New FolderTree())
        Dim desktop = tree.Nodes(0)
        Assert.That(desktop.Text, [Is].EqualTo("Desktop"))
        ' The desktop's virtual folders come first, followed by Projects, the real folder in
        ' C:\Desktop.
        Assert.That(Texts(desktop.Nodes), [Is].EqualTo({"My Documents", "My Computer", "Recycle Bin", "Projects"}))
        Child(desktop, "My Computer").Expand()
        Dim c = Child(Child(desktop, "My Computer"), "Local Disk (C:)")
        Assert.That(c.Type, [Is].EqualTo(FolderTree.NodeTypes.DriveFixed))
        ' A drive that has not been expanded holds one "?" child, which gives it an expand button
        ' before its folders are read.
        Assert.That(Texts(c.Nodes), [Is].EqualTo({"?"}))
        c.Expand()
        ' The folders are read on expand in case-insensitive order, so "data" comes before
        ' "Desktop".
        Assert.That(Texts(c.Nodes), [Is].EqualTo({"data", "Desktop", "My Documents"}))
        Dim data = Child(c, "data")
        data.Expand()
        Assert.That(Texts(Child(data, "sub").Nodes), [Is].EqualTo({"?"}), "a folder that holds something")
        ' An empty folder gets no placeholder child, so no expand button is shown for it.
        Assert.That(Child(data, "empty").Nodes.Count, [Is].EqualTo(0), "an empty folder has no expand button")
        Assert.That(Child(desktop, "Projects").Nodes.Count, [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub BuildsFromEachRootFolder()
        Dim tree = OnForm(New FolderTree())
        tree.RootFolder = "My Computer"
        Assert.That(tree.Nodes(0).Type, [Is].EqualTo(FolderTree.NodeTypes.MyComputer))
        ' A "My Computer" root lists only the drives, here just C:.
        Assert.That(Texts(tree.Nodes(0).Nodes), [Is].EqualTo({"Local Disk (C:)"}))
        tree.RootFolder = "My Documents"
        Assert.That(tree.Nodes(0).FilePath, [Is].EqualTo("C:\My Documents"))
        Assert.That(Texts(tree.Nodes(0).Nodes), [Is].EqualTo({"Letters"}))
        ' A folder path as root shows the full path as its text and, by default, lists only
        ' subfolders, not files.
        tree.RootFolder = "C:\data"
        Assert.That(tree.Nodes(0).Text, [Is].EqualTo("C:\data"))
        Assert.That(Texts(tree.Nodes(0).Nodes), [Is].EqualTo({"empty", "sub"}))
        ' Rebuilding from a new root selects the root node.
        Assert.That(tree.SelectedNode, [Is].SameAs(tree.Nodes(0)))
    End Sub

    <Test>
    Public Sub SwitchesRebuildTheTreeAndIncludeFilesListsThemAfterTheFolders()
        Dim tree = OnForm(New FolderTree())
        tree.RootFolder = "C:\data"
        tree.IncludeFiles = True
        ' With files included, the files follow the folders, and a file node still reports the
        ' Folder type.
        Assert.That(Texts(tree.Nodes(0).Nodes), [Is].EqualTo({"empty", "sub", "a.txt", "b.log", "c.bin"}))
        Assert.That(Child(tree.Nodes(0), "a.txt").Type, [Is].EqualTo(FolderTree.NodeTypes.Folder))
        IO.Directory.CreateDirectory("C:/data/new")
        Try
            ' Changing any switch rebuilds the tree, so the folder created just before appears
            ' without a Refresh.
            tree.ShowHiddenItems = False
            Assert.That(Texts(tree.Nodes(0).Nodes), Has.Member("new"))
        Finally
            IO.Directory.Delete("C:/data/new")
        End Try
        tree.ShowSystemItems = False
        ' The rebuild after "new" was deleted no longer lists it.
        Assert.That(Texts(tree.Nodes(0).Nodes), Has.No.Member("new"))
        tree.RootFolder = "desktop"
        tree.ShowRecycleBin = False
        Assert.That(Texts(tree.Nodes(0).Nodes), Has.No.Member("Recycle Bin"))
        tree.IconSize = FolderTree.IconSize2Display.Large
        ' Large icons raise ItemHeight to 34.
        Assert.That(tree.ItemHeight, [Is].EqualTo(34))
    End Sub

    <Test>
    Public Sub SelectsANodeByPathRaisingAfterSelectOnce()
        Dim tree = OnForm(New FolderTree())
        Dim selected As New List(Of FolderTreeNode)
        AddHandler tree.AfterSelect, Sub(s, e) selected.Add(e.Node)
        ' Selecting a deep path expands each part along the way but raises AfterSelect only once,
        ' for the final node.
        Assert.That(tree.SelectNodeFromFilePath("C:\data\sub\deep"), [Is].True)
        Assert.That(tree.SelectedNode.FilePath, [Is].EqualTo("C:\data\sub\deep"))
        Assert.That(selected, [Is].EqualTo({tree.SelectedNode}))
        Assert.That(tree.SelectedNode.Parent.IsExpanded, [Is].True)
        Assert.That(tree.SelectedDrive.DriveLetter, [Is].EqualTo("C"))
        Assert.That(tree.SelectNodeFromFilePath("C:\data\missing"), [Is].False)
        ' A path that is not found returns False and leaves the last part that was found selected.
        Assert.That(tree.SelectedNode.FilePath, [Is].EqualTo("C:\data"), "stops at the last part found")
    End Sub

    <Test>
    Public Sub FindsNodesByFilePathAndByDisplayPath()
        Dim tree = OnForm(New FolderTree())
        tree.SelectNodeFromFilePath("C:\data\sub")
        Dim root = tree.Nodes(0)
        ' The search accepts a trailing "\", but the node found keeps its FilePath without one.
        Dim subNode = tree.GetNodeFromFilePath(root, "C:\data\sub\")
        Assert.That(subNode.FilePath, [Is].EqualTo("C:\data\sub"))
        Assert.That(tree.GetNodeFromFilePath(root, "C:\").Text, [Is].EqualTo("Local Disk (C:)"))
        ' A display path is matched against node texts from the desktop down, without regard to
        ' case.
        Assert.That(tree.GetNodeFromFullPath(root, "desktop\my computer\local disk (c:)\data\sub"), [Is].SameAs(subNode))
        Assert.That(tree.GetNodeFromFilePath(root, "C:\nowhere"), [Is].Null)
        Assert.That(tree.SelectNodeFromFullPath("Desktop\My Computer\Local Disk (C:)\data\empty"), [Is].True)
        Assert.That(tree.SelectedNode.FilePath, [Is].EqualTo("C:\data\empty"))
        Assert.That(tree.SelectNodeFromFullPath("Elsewhere\data"), [Is].False)
        Assert.That(tree.SelectNodeFromIndex(0), [Is].True)
        Assert.That(tree.SelectedNode, [Is].SameAs(root))
        ' An index with no node returns False.
        Assert.That(tree.SelectNodeFromIndex(5), [Is].False)
    End Sub

    <Test>
    Public Sub WalksAPathBelowAFolderRoot()
        Dim tree = OnForm(New FolderTree())
        tree.RootFolder = "C:\data"
        Assert.That(tree.SelectNodeFromFilePath("C:\data\sub\deep"), [Is].True)
        Assert.That(tree.SelectedNode.FilePath, [Is].EqualTo("C:\data\sub\deep"))
        ' A path outside the folder root cannot be reached and returns False.
        Assert.That(tree.SelectNodeFromFilePath("C:\Desktop"), [Is].False, "outside the root")
    End Sub

    <Test>
    Public Sub RefreshRereadsAFolderAndDropsAVanishedOne()
        Dim tree = OnForm(New FolderTree())
        tree.SelectNodeFromFilePath("C:\data")
        Dim data = tree.SelectedNode
        IO.Directory.CreateDirectory("C:/data/fresh")
        IO.Directory.CreateDirectory("C:/data/gone")
        Try
            ' Refreshing a node rereads its folder, so the two folders created afterwards appear
            ' in sorted order.
            tree.Refresh(data)
            Assert.That(Texts(data.Nodes), [Is].EqualTo({"empty", "fresh", "gone", "sub"}))
            IO.Directory.Delete("C:/data/gone")
            ' Refreshing a node whose folder was deleted removes that node from its parent.
            tree.Refresh(Child(data, "gone"))
            Assert.That(Texts(data.Nodes), [Is].EqualTo({"empty", "fresh", "sub"}))
        Finally
            IO.Directory.Delete("C:/data/fresh")
        End Try
        Dim made = tree.CreateNode("C:\data\sub")
        Assert.That(made.Text, [Is].EqualTo("sub"))
        made.Text = "old"
        ' UpdateNode rereads the node from its path, which restores the text "sub".
        tree.UpdateNode(made)
        Assert.That(made.Text, [Is].EqualTo("sub"))
        Assert.That(tree.CreateNode(CSIDLs.CSIDL_PERSONAL, FolderTree.NodeTypes.SystemFolder).FilePath, [Is].EqualTo("C:\My Documents"))
        tree.Refresh(tree.Nodes(0))
        ' Rereading the desktop keeps its virtual folders ahead of Projects.
        Assert.That(Texts(tree.Nodes(0).Nodes), [Is].EqualTo({"My Documents", "My Computer", "Recycle Bin", "Projects"}), "the desktop keeps its virtual folders")
    End Sub

    <Test>
    Public Sub EditingADriveLabelRenamesTheDrive()
        Dim tree = OnForm(New EditedTree())
        tree.AutoRename = True
        Dim renamed As New List(Of String)
        AddHandler tree.ItemRenamed, Sub(s, n, old) renamed.Add(old)
        tree.SelectNodeFromFilePath("C:\")
        Dim c = tree.SelectedNode
        Try
            tree.Edit(c, "Work")
            ' The new label becomes the volume label, and the node then shows it with the drive
            ' letter.
            Assert.That(c.Text, [Is].EqualTo("Work (C:)"))
            Assert.That(New DriveInfo().Item("C"c).VolumeLabel, [Is].EqualTo("Work"))
            ' ItemRenamed reports the drive's path from before the rename.
            Assert.That(renamed, [Is].EqualTo({"C:\"}))
            ' A refused label raises no second ItemRenamed.
            tree.Edit(c, New String("x"c, 40))
            Assert.That(c.Text, [Is].EqualTo("Work (C:)"), "a refused label restores the old one")
            Assert.That(renamed.Count, [Is].EqualTo(1))
        Finally
            Dim drives As New DriveInfo()
            ' The label is cleared afterwards even when an assertion fails.
            drives("C"c).VolumeLabel = ""
        End Try
    End Sub

    <Test>
    Public Sub AutoRenameRefusesVirtualFoldersAndRestoresAFailedFolderRename()
        Dim tree = OnForm(New EditedTree())
        tree.AutoRename = True
        Dim edits As New List(Of String)
        AddHandler tree.BeforeLabelEdit, Sub(s, e) edits.Add("before " & e.Node.Text)
        AddHandler tree.AfterLabelEdit, Sub(s, e) edits.Add("after " & e.Label)
        tree.Edit(Child(tree.Nodes(0), "My Computer"), "Mine")
        ' A virtual folder cannot be edited, so neither label-edit event is raised.
        Assert.That(edits, [Is].Empty)
        ' Under Mono, DirectoryInfo.Parent splits on "/", so this move misses and must be undone.
        Dim projects = Child(tree.Nodes(0), "Projects")
        tree.Edit(projects, "Work")
        Assert.That(projects.Text, [Is].EqualTo("Projects"))
        ' Both events run for Projects, yet its text goes back to "Projects".
        Assert.That(edits, [Is].EqualTo({"before Projects", "after Work"}))
    End Sub
End Class
