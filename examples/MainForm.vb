''' <summary>
''' The library's short example: a folder tree on the left and a file list beside it, linked so
''' that each follows the other. The title shows the folder opened in the list, or the file
''' activated there.
''' </summary>
Public Class MainForm
    Inherits Form

    Private WithEvents Tree As New FolderTree()
    Private WithEvents List As New FileList()

    Public Sub New()
        Text = "Folders"
        Size = New Size(900, 560)
        Tree.Dock = DockStyle.Left
        Tree.Width = 280
        List.Dock = DockStyle.Fill
        List.View = View.Details
        List.ShowFolders = True
        Controls.Add(List)
        Controls.Add(Tree)
    End Sub

    ' Linked once the form loads: under Mono, a list filled before its form shows has no header.
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Tree.SelectNodeFromFilePath("C:\")
        List.FolderTree = Tree
    End Sub

    Private Sub List_FolderChanged(ByVal sender As Object, ByVal e As FolderChangedEventArgs) Handles List.FolderChanged
        Text = e.Folder
    End Sub

    Private Sub List_ItemActivate(ByVal sender As Object, ByVal e As ItemActivateEventArgs) Handles List.ItemActivate
        Text = e.Item.FullName
    End Sub

    Public Shared Sub Main()
        Application.Run(New MainForm())
    End Sub
End Class
