''' <summary>
''' Runs a FileList over the data folder made by the Drives fixture, checking what it lists, how it
''' sorts, how activation moves between folders, how a label edit renames on disk, and how items and
''' columns are built. UsedList reaches the protected On... handlers, so a test can play a column
''' click, an item activation or a label edit without mouse or keyboard. Rows and Names flatten the
''' items into strings, so that a whole listing is compared in one assertion. A test that adds files
''' or folders removes them in Finally, because other tests expect the fixture's contents exactly.
''' </summary>
<TestFixture>
Public Class FileListTests

    ''' <summary>A list that takes the clicks, activations and label edits a user makes.</summary>
    Private Class UsedList
        Inherits FileList
        Public Sub ClickColumn(ByVal column As Integer)
            OnColumnClick(New ColumnClickEventArgs(column))
        End Sub
        Public Sub Activate(ByVal text As String)
            SelectedIndices.Clear()
            ' First throws if no item has this text; passing Nothing leaves the selection empty
            ' before the activation is raised.
            If text IsNot Nothing Then Items.Cast(Of FileListItem)().First(Function(i) i.Text = text).Selected = True
            OnItemActivate(EventArgs.Empty)
        End Sub
        ''' <summary>Edits a label as the ListView does: an accepted label becomes the text.</summary>
        Public Function Edit(ByVal fullName As String, ByVal label As String) As Boolean
            ' The string indexer matches FullName without regard to case, and a folder's FullName
            ' ends in "\".
            Dim item As FileListItem = Items(fullName)
            Dim before As New LabelEditEventArgs(item.Index)
            OnBeforeLabelEdit(before)
            If before.CancelEdit Then Return False
            Dim after As New LabelEditEventArgs(item.Index, label)
            OnAfterLabelEdit(after)
            ' The text changes only when the list did not cancel, so a refused rename leaves the
            ' old label in place.
            If Not after.CancelEdit Then item.Text = label
            Return Not after.CancelEdit
        End Function
    End Class

    <TearDown>
    Public Sub CloseForms()
        Shown.CloseForms()
    End Sub

    Private Shared Function Rows(ByVal list As FileList) As String()
        ' Only the first three subitems are kept, giving "name|size|type" for each item.
        Return list.Items.Cast(Of FileListItem)().Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Take(3).Select(Function(s) s.Text))).ToArray()
    End Function

    Private Shared Function Names(ByVal list As FileList) As String()
        Return list.Items.Cast(Of FileListItem)().Select(Function(i) i.Text).ToArray()
    End Function

    <Test>
    Public Sub ListsAFolderWithSizeTypeAndDate()
        Dim list = OnForm(New FileList())
        list.Folder = "C:\data"
        ' Sizes are shown in whole KB rounded up: 1500 bytes gives "2 KB" and 10 bytes gives "1
        ' KB". The expected rows leave out .hidden.
        Assert.That(Rows(list), [Is].EqualTo({"a.txt|2 KB|TXT File", "b.log|1 KB|LOG File", "c.bin|5 KB|BIN File"}))
        Dim stamp = IO.File.GetLastWriteTime("C:/data/a.txt")
        Assert.That(list.Items(0).DateModified, Does.Contain(stamp.ToString("HH:mm")))
        list.ShowFolders = True
        ' With folders shown, ".." and the subfolders empty and sub join the three files.
        Assert.That(Names(list), [Is].EqualTo({"..", "a.txt", "b.log", "c.bin", "empty", "sub"}))
        Assert.That(list.Items("C:\data\sub\").SubItems(2).Text, [Is].EqualTo("File Folder"))
        Assert.That(list.Items(0).SubItems(2).Text, [Is].EqualTo("Parent Folder"))
        list.Folder = ""
        ' An empty Folder lists the drives instead of a folder's contents.
        Assert.That(Names(list), [Is].EqualTo({"Local Disk (C:)"}))
        Assert.That(list.Items(0).Type, [Is].EqualTo(FileListItem.ItemTypes.Drive))
        Assert.That(list.Items(0).SubItems(1).Text, Does.EndWith(" MB"))
    End Sub

    <Test>
    Public Sub ShowsTheSizeOfAFileOverTwoGigabytes()
        Using f As New IO.FileStream("C:/data/empty/large.bin", IO.FileMode.Create)
            f.SetLength(3L << 30)
        End Using
        Try
            Dim list = OnForm(New FileList())
            list.Folder = "C:\data\empty"
            ' 3L << 30 is 3,221,225,472 bytes; divided by 1024 this gives 3,145,728 KB, a count
            ' above Int32.MaxValue, so the size must be carried as a Long.
            Assert.That(list.Items(0).SubItems(1).Text, [Is].EqualTo("3,145,728 KB"))
            Assert.That(list.Items(0).Size, [Is].EqualTo(3L << 30))
        Finally
            IO.File.Delete("C:/data/empty/large.bin")
        End Try
    End Sub

    <Test>
    Public Sub FilterAndSwitchesRelist()
        Dim list = OnForm(New FileList())
        Dim ready As Integer
        AddHandler list.FileListReady, Sub() ready += 1
        list.Folder = "C:\data"
        ' The filter is a comma-separated list of patterns, matched here without regard to case,
        ' so "*.TXT" still picks up a.txt.
        list.Filter = "*.TXT,*.log"
        Assert.That(Names(list), [Is].EqualTo({"a.txt", "b.log"}))
        ' A blank filter falls back to "*.*", and all three files come back.
        list.Filter = " "
        Assert.That(list.Filter, [Is].EqualTo("*.*"))
        Assert.That(Names(list).Length, [Is].EqualTo(3))
        ready = 0
        ' A single switch change must relist exactly once, raising FileListReady one time.
        list.ShowDetails = False
        Assert.That(ready, [Is].EqualTo(1))
        Assert.That(list.Items(0).SubItems(2).Text, [Is].EqualTo("File"), "fast mode asks the shell nothing")
        ' In the mode without details, items get no icon, so ImageIndex stays -1.
        Assert.That(list.Items(0).ImageIndex, [Is].EqualTo(-1))
        Dim grown As Integer = list.Items.Count
        Drives.MakeFile("C:/data/d.txt", 1)
        Try
            ' Refresh rereads the folder and picks up d.txt, which was created after the listing.
            list.Refresh()
            Assert.That(list.Items.Count, [Is].EqualTo(grown + 1))
        Finally
            IO.File.Delete("C:/data/d.txt")
        End Try
        list.AutoSizeColumns = False
        list(0).Width = 5
        ' Turning AutoSizeColumns back on resizes the columns again once pending messages are
        ' handled, so the width set by hand no longer holds.
        list.AutoSizeColumns = True
        Application.DoEvents()
        Assert.That(list(0).Width, [Is].Not.EqualTo(5))
        ' OwnerPopulated empties the list and leaves filling it to the caller.
        list.OwnerPopulated = True
        Assert.That(list.Items.Count, [Is].EqualTo(0))
        list.ColumnFileNameCaption = "File"
        list.ColumnDateModifiedCaption = "Changed"
        ' Only the two renamed captions change; Size and Type keep their defaults.
        Assert.That(CType(list, ListView).Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Text), [Is].EqualTo({"File", "Size", "Type", "Changed"}))
    End Sub

    <Test>
    Public Sub AColumnClickSortsAndASecondReversesWithFoldersFirst()
        Dim list = OnForm(New UsedList())
        list.ShowFolders = True
        list.Folder = "C:\data"
        ' Column 1 is Size. Ascending puts folders first, files then run 1, 2 and 5 KB, giving
        ' b.log, a.txt, c.bin.
        list.ClickColumn(1)
        Assert.That(Names(list).Skip(3), [Is].EqualTo({"b.log", "a.txt", "c.bin"}))
        ' Folders have a blank size, so empty and sub compare equal, and either order is accepted
        ' after "..".
        Assert.That(Names(list).Take(3), [Is].EqualTo({"..", "empty", "sub"}).Or.EqualTo({"..", "sub", "empty"}))
        list.ClickColumn(1)
        ' A second click on the same column reverses the order: files come first from largest to
        ' smallest, and ".." moves to the very end.
        Assert.That(Names(list).Take(3), [Is].EqualTo({"c.bin", "a.txt", "b.log"}))
        Assert.That(Names(list)(5), [Is].EqualTo(".."))
        list.ClickColumn(2)
        ' A click on a new column sorts ascending by type text: BIN File, LOG File, TXT File.
        Assert.That(Names(list), [Is].EqualTo({"..", "empty", "sub", "c.bin", "b.log", "a.txt"}))
        list.Sorting = SortOrder.Descending
        Assert.That(list.Sorting, [Is].EqualTo(SortOrder.Descending))
        ' Setting Sorting directly reverses the whole list, including the folders and "..".
        Assert.That(Names(list), [Is].EqualTo({"c.bin", "b.log", "a.txt", "sub", "empty", ".."}))
    End Sub

    <Test>
    Public Sub SizeSortsByNumber()
        Drives.MakeFile("C:/data/sub/y.txt", 12 * 1024)
        Drives.MakeFile("C:/data/sub/z.txt", 9 * 1024)
        Try
            Dim list = OnForm(New UsedList())
            list.Folder = "C:\data\sub"
            list.ClickColumn(1)
            ' The sizes are 1, 9 and 12 KB and must sort by number; a plain text compare would put
            ' "12 KB" before "9 KB".
            Assert.That(Names(list), [Is].EqualTo({"x.txt", "z.txt", "y.txt"}))
        Finally
            IO.File.Delete("C:/data/sub/y.txt")
            IO.File.Delete("C:/data/sub/z.txt")
        End Try
    End Sub

    <Test>
    Public Sub ActivatingOpensFoldersAndDrivesAndReportsFiles()
        Dim list = OnForm(New UsedList())
        Dim changed As New List(Of String)
        Dim activated As New List(Of String)
        AddHandler list.FolderChanged, Sub(s, e) changed.Add(e.Folder)
        AddHandler list.ItemActivate, Sub(s, e) activated.Add(e.Item.FullName)
        list.ShowFolders = True
        list.Folder = ""
        ' Activating a drive or a folder opens it and raises FolderChanged with the new path,
        ' which ends in "\".
        list.Activate("Local Disk (C:)")
        list.Activate("data")
        list.Activate("sub")
        ' Only a file raises ItemActivate, carrying the item's full path.
        list.Activate("x.txt")
        ' ".." opens "C:\data" without a trailing "\", the same value that ParentDir gives for
        ' "C:\data\sub\".
        list.Activate("..")
        ' With nothing selected, activation raises neither event, so both lists keep their counts.
        list.Activate(Nothing)
        Assert.That(list.Folder, [Is].EqualTo("C:\data"))
        Assert.That(changed, [Is].EqualTo({"C:\", "C:\data\", "C:\data\sub\", "C:\data"}))
        Assert.That(activated, [Is].EqualTo({"C:\data\sub\x.txt"}))
    End Sub

    <Test>
    Public Sub ALinkedTreeAndListFollowEachOther()
        Dim tree As New FolderTree()
        Dim list As New UsedList()
        Dim f As Form = OnForm(New Form With {.TopLevel = False})
        f.Controls.Add(tree)
        f.Controls.Add(list)
        tree.SelectNodeFromFilePath("C:\data")
        list.ShowFolders = True
        ' Linking takes over the tree's current selection as the list's folder.
        list.FolderTree = tree
        Assert.That(list.Folder, [Is].EqualTo("C:\data"))
        tree.SelectNodeFromFilePath("C:\data\sub")
        ' Selecting in the tree relists the list, which shows ".." first, then the folder deep,
        ' then the file.
        Assert.That(Names(list), [Is].EqualTo({"..", "deep", "x.txt"}))
        list.Activate("deep")
        ' Opening a folder in the list moves the tree's selection to match; the tree's FilePath
        ' has no trailing "\".
        Assert.That(tree.SelectedNode.FilePath, [Is].EqualTo("C:\data\sub\deep"))
        Assert.That(list.Folder, [Is].EqualTo("C:\data\sub\deep"))
    End Sub

    <Test>
    Public Sub EditingALabelRenamesOnDiskAndAFailedRenameReverts()
        IO.Directory.CreateDirectory("C:/data/empty/old")
        Drives.MakeFile("C:/data/empty/f.txt", 1)
        Drives.MakeFile("C:/data/empty/taken.txt", 1)
        Try
            Dim list = OnForm(New UsedList())
            list.AutoRename = True
            list.ShowFolders = True
            list.Folder = "C:\data\empty"
            Dim renamed As New List(Of String)
            AddHandler list.ItemRenamed, Sub(sender, fli, old) renamed.Add(old & ">" & fli.FullName)
            Assert.That(list.Edit("C:\data\empty\f.txt", "g.txt"), [Is].True)
            ' Folder renames chain: the second edit finds the item by its new name "mid\", so the
            ' item's FullName must follow each rename.
            Assert.That(list.Edit("C:\data\empty\old\", "mid"), [Is].True)
            Assert.That(list.Edit("C:\data\empty\mid\", "new"), [Is].True)
            Assert.That(IO.File.Exists("C:/data/empty/g.txt"), [Is].True)
            Assert.That(IO.Directory.Exists("C:/data/empty/new"), [Is].True)
            Assert.That(renamed, [Is].EqualTo({"C:\data\empty\f.txt>C:\data\empty\g.txt",
                                                "C:\data\empty\old\>C:\data\empty\mid\",
                                                "C:\data\empty\mid\>C:\data\empty\new\"}))
            ' Renaming onto an existing file fails; the edit is then cancelled and the label
            ' reverts.
            Assert.That(list.Edit("C:\data\empty\g.txt", "taken.txt"), [Is].False, "a failed rename reverts")
            ' This full name belongs to the ".." item, which refuses edits.
            Assert.That(list.Edit("C:\data\empty\", "up"), [Is].False, "'..' can't be edited")
            list.Folder = ""
            Assert.That(list.Edit("C:\", "disk"), [Is].False, "a drive can't be edited")
            Assert.That(renamed.Count, [Is].EqualTo(3))
        Finally
            ' The folder is deleted and made again empty, since other tests write into it or
            ' expect it to have no children.
            IO.Directory.Delete("C:/data/empty", True)
            IO.Directory.CreateDirectory("C:/data/empty")
        End Try
    End Sub

    <Test>
    Public Sub CreatesItemsAndSelectsThemByIndexAndName()
        Dim list = OnForm(New FileList())
        list.Folder = "C:\data"
        Dim listedDate As String = list.Items("C:\data\a.txt").DateModified
        list.OwnerPopulated = True
        list.Items.Add(list.CreateItem("C:\data\a.txt"))
        ' A folder path given without "\" gets one, because FileListItem adds it for every type
        ' except File.
        list.Items.Add(list.CreateItem("C:\data\sub"))
        ' Text passed in for size and date is shown as given rather than read from disk.
        list.Items.Add(list.CreateItem("C:\data\b.log", "1 KB", "today", FileListItem.ItemTypes.File))
        list.Items.Add(list.CreateItem("Bee", "C:\data\c.bin", "5 KB", "today", FileListItem.ItemTypes.File))
        ' The last argument supplies the type text shown in the third column.
        list.Items.Add(list.CreateItem("Odd", "C:\data\odd", "", "", FileListItem.ItemTypes.Folder, 7, "Odd Folder"))
        Assert.That(Rows(list), [Is].EqualTo({"a.txt|2 KB|TXT File", "sub||File Folder", "b.log|1 KB|LOG File", "Bee|5 KB|BIN File", "Odd||Odd Folder"}))
        ' The lookup is case-insensitive, so "c:\DATA\a.txt" finds the item for "C:\data\a.txt".
        Dim a As FileListItem = list.Items("c:\DATA\a.txt")
        Assert.That({a.Name, a.Extension, a.ParentDir, a.FullName}, [Is].EqualTo({"a.txt", ".txt", "C:\data", "C:\data\a.txt"}))
        ' Size reads the file on disk, giving its 1500 bytes rather than the "2 KB" shown.
        Assert.That(a.Size, [Is].EqualTo(1500))
        Assert.That(a.DateModified, [Is].EqualTo(listedDate))
        Dim folder As FileListItem = list.Items(1)
        Assert.That({folder.Name, folder.Extension, folder.ParentDir, folder.FullName}, [Is].EqualTo({"sub", "", "C:\data", "C:\data\sub\"}))
        Assert.That(folder.Size, [Is].EqualTo(0))
        Assert.That(list.Items(2).DateModified, [Is].EqualTo("today"))
        list.SelectAll()
        Assert.That(list.SelectedItems.Count, [Is].EqualTo(5))
        Assert.That(list.SelectedItems(3).Text, [Is].EqualTo("Bee"))
        ' Odd's full name became "C:\data\odd\"; the lookup matches it in upper case.
        Assert.That(list.SelectedItems("C:\DATA\ODD\").Text, [Is].EqualTo("Odd"))
        Assert.That(list.SelectedItems("C:\nothing"), [Is].Null)
    End Sub

    <Test>
    Public Sub ParentDirAndNameFollowTheTrailingBackslash()
        Dim list As New FileList()
        ' "C:\" splits into "C:" and an empty part, so Name gives "C:"; because the path ends in
        ' ":\", ParentDir gives "".
        Dim root = list.CreateItem("C:", "C:\", "", "", FileListItem.ItemTypes.Folder, 0, "")
        Assert.That({root.Name, root.ParentDir}, [Is].EqualTo({"C:", ""}))
        ' "D:" gets a trailing "\" because it is not a File, and a Drive always has an empty
        ' ParentDir.
        Dim drive = list.CreateItem("D", "D:", "", "", FileListItem.ItemTypes.Drive, 0, "")
        Assert.That({drive.FullName, drive.ParentDir}, [Is].EqualTo({"D:\", ""}))
        ' With no dot in the name, Extension gives "", and ParentDir cuts at the last "\".
        Dim noDot = list.CreateItem("x", "C:\data\README", "", "", FileListItem.ItemTypes.File, 0, "")
        Assert.That({noDot.Extension, noDot.ParentDir}, [Is].EqualTo({"", "C:\data"}))
    End Sub

    <Test>
    Public Sub TheFourBuiltInColumnsStay()
        Dim list = OnForm(New FileList())
        Dim extra As New FileListColumnHeader(FileListColumnHeader.ColumnTypes.NumberBased) With {.Text = "Extra"}
        list.AddColumn(extra)
        list.AddColumn(New FileListColumnHeader() With {.Text = "More"})
        ' Index 2 is the built-in Type column, which is kept, so the count stays at 6.
        list.RemoveColumnAt(2)
        Assert.That(CType(list, ListView).Columns.Count, [Is].EqualTo(6))
        list.RemoveColumn(extra)
        Assert.That(CType(list, ListView).Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Text), [Is].EqualTo({"Name", "Size", "Type", "Modified", "More"}))
        ' Index 4 is now the added "More" column, so removing it leaves the four built-in columns.
        list.RemoveColumnAt(4)
        Assert.That(CType(list, ListView).Columns.Count, [Is].EqualTo(4))
    End Sub
End Class
