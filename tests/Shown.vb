''' <summary>
''' Puts controls on a form that is shown, as a program would, and closes it after the test.
''' </summary>
Public Module Shown
    Private ReadOnly Forms As New List(Of Form)

    Public Function OnForm(Of T As Control)(ByVal control As T) As T
        Dim f As New Form()
        control.Dock = DockStyle.Fill
        f.Controls.Add(control)
        f.Show()
        Application.DoEvents()
        Forms.Add(f)
        Return control
    End Function

    Public Sub CloseForms()
        For Each f In Forms
            f.Dispose()
        Next
        Forms.Clear()
    End Sub

    Public Function Texts(ByVal nodes As TreeNodeCollection) As String()
        Return nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray()
    End Function

    Public Function Child(ByVal node As TreeNode, ByVal text As String) As FolderTreeNode
        Return node.Nodes.Cast(Of FolderTreeNode)().First(Function(n) n.Text = text)
    End Function
End Module
