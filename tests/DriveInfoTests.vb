''' <summary>
''' Checks the drive list and the system-folder lookup against the work folder set up by the Drives
''' fixture, in which C: is the only drive present and the desktop and My Documents sit directly
''' under it. Each test builds its own DriveInfo, so reading one instance and then a fresh one shows
''' what a single object keeps and what is read back from the volume.
''' </summary>
<TestFixture>
Public Class DriveInfoTests

    <Test>
    Public Sub ListsTheDrivesWithTheirVolumeFacts()
        Dim drives As New DriveInfo()
        Assert.That(drives.Count, [Is].EqualTo(1))
        Dim c As DriveInfo.Drive = drives(0)
        Assert.That(c.DriveLetter, [Is].EqualTo("C"))
        Assert.That(c.DriveType, [Is].EqualTo(DriveInfo.DriveTypes.DRIVE_FIXED))
        Assert.That(c.DriveIsReady, [Is].True)
        Assert.That(c.DriveSize, [Is].GreaterThan(0))
        ' The space figures must nest: free space lies between 1 and the drive size, and available
        ' space between 1 and free space.
        Assert.That(c.FreeSpace, [Is].InRange(1L, c.DriveSize))
        Assert.That(c.AvailableSpace, [Is].InRange(1L, c.FreeSpace))
        Assert.That(c.Serial, Does.Match("^[0-9A-F]{4}:[0-9A-F]{4}$"))
        Assert.That(c.FileSystem, [Is].Not.Empty)
        ' A lowercase letter must return the very object found at index 0.
        Assert.That(drives("c"c), [Is].SameAs(c))
    End Sub

    <Test>
    Public Sub LooksUpALetterInAnyCaseAndGivesNothingForAnUnknownOne()
        Dim drives As New DriveInfo()
        Assert.That(drives("C"c), [Is].SameAs(drives("c"c)))
        Assert.That(drives("Q"c), [Is].Null)
    End Sub

    <Test>
    Public Sub ANewLabelRenamesTheDriveAndIsReadBackAfterRefresh()
        Dim c As DriveInfo.Drive = New DriveInfo().Item("C"c)
        Dim old As String = c.VolumeLabel
        Try
            c.VolumeLabel = "Work"
            Dim again As DriveInfo.Drive = New DriveInfo().Item("C"c)
            Assert.That(again.VolumeLabel, [Is].EqualTo("Work"))
            ' A 40-character label is expected to be refused, so after Refresh rereads the volume
            ' the label must still be "Work".
            c.VolumeLabel = New String("x"c, 40)
            c.Refresh()
            Assert.That(c.VolumeLabel, [Is].EqualTo("Work"), "a refused label leaves the old one")
        Finally
            ' The label read before the test is put back even when an assertion fails.
            c.VolumeLabel = old
        End Try
    End Sub

    <Test>
    Public Sub RefreshOfAVanishedDriveKeepsTheLastValuesAndIsNotReady()
        IO.Directory.CreateDirectory("E:")
        Dim e As DriveInfo.Drive = New DriveInfo().Item("E"c)
        Dim serial As String = e.Serial
        ' Deleting the E: folder makes the drive vanish between the first read and the Refresh.
        IO.Directory.Delete("E:")
        e.Refresh()
        Assert.That(e.DriveIsReady, [Is].False)
        Assert.That(e.Serial, [Is].EqualTo(serial))
    End Sub

    <Test>
    Public Sub GivesTheFullPathOfASystemFolder()
        Dim folders As New CommonFolders()
        ' Both system folders resolve to folders under C: in the work folder.
        Assert.That(folders.GetFolder(CSIDLs.CSIDL_DESKTOP), [Is].EqualTo("C:\Desktop"))
        Assert.That(folders.GetFolder(CSIDLs.CSIDL_PERSONAL), [Is].EqualTo("C:\My Documents"))
    End Sub
End Class
