''' <summary>
''' Carries a selected FolderTreeNode; code in the assembly sets m_node, and Node returns it.
''' </summary>
Public Class AfterSelectEventArgs
    Friend m_node As FolderTreeNode

    Public Sub New()
    End Sub
    Public ReadOnly Property Node() As FolderTreeNode
        Get
            Return m_node
        End Get
    End Property
End Class
