''' <summary>
''' Runs the tests in a folder of their own that holds drive C: (a folder named "C:", as the
''' stand-in in stubs/ reads it), with a desktop, My Documents and a data folder. It is made before
''' any control is created, since the library reads the drives once.
''' </summary>
<SetUpFixture>
Public Class Drives
    Public Shared WorkFolder As String

    <OneTimeSetUp>
    Public Sub MakeDrives()
        WorkFolder = IO.Path.Combine(IO.Path.GetTempPath(), "fsc-tests-" & Guid.NewGuid().ToString("N"))
        For Each folder In {"C:/Desktop/Projects", "C:/My Documents/Letters", "C:/data/sub/deep", "C:/data/empty"}
            IO.Directory.CreateDirectory(IO.Path.Combine(WorkFolder, folder))
        Next
        IO.Directory.SetCurrentDirectory(WorkFolder)
        MakeFile("C:/data/a.txt", 1500)
        MakeFile("C:/data/b.log", 10)
        MakeFile("C:/data/c.bin", 5000)
        MakeFile("C:/data/.hidden", 1)
        MakeFile("C:/data/sub/x.txt", 1)
    End Sub

    Public Shared Sub MakeFile(ByVal path As String, ByVal size As Integer)
        IO.File.WriteAllBytes(path, New Byte(size - 1) {})
    End Sub

    <OneTimeTearDown>
    Public Sub RemoveDrives()
        IO.Directory.SetCurrentDirectory(IO.Path.GetTempPath())
        IO.Directory.Delete(WorkFolder, True)
    End Sub
End Class
