' Defines the tree nodes used for folders and a read-only list of them. Each FolderTreeNode
' carries a node type, a file path and a Scanned flag beside the usual TreeNode text and image
' indexes; the list can be filled only from within the assembly through Add.
#Region "FolderTreeNodeCollection"

Public Class FolderTreeNodeCollection
  Inherits ReadOnlyCollectionBase

  Default Public ReadOnly Property Item(ByVal Index As Integer) As FolderTreeNode
    Get
      Return CType(MyBase.InnerList(Index), FolderTreeNode)
    End Get
  End Property

  ''' <summary>
  ''' Returns the collection itself, so callers can write either Coll(i) or Coll.Nodes(i).
  ''' </summary>
  Public ReadOnly Property Nodes As FolderTreeNodeCollection
    Get
      Return Me
    End Get
  End Property

  Friend Sub Add(N As FolderTreeNode)

    MyBase.InnerList.Add(N)

  End Sub

End Class

#End Region

#Region "FolderTreeNode"

Public Class FolderTreeNode
  Inherits TreeNode

  Friend m_NodeType As FolderTree.NodeTypes = FolderTree.NodeTypes.Folder

  Friend Scanned As Boolean = False

  Friend m_FilePath As String = ""

  ''' <summary>
  ''' Gets the type of the node.
  ''' </summary>
  Public ReadOnly Property [Type] As FolderTree.NodeTypes
    Get
      Return Me.m_NodeType
    End Get
  End Property

  Public ReadOnly Property FilePath As String
    Get
      Return Me.m_FilePath
    End Get
  End Property

  Friend WriteOnly Property SelectedImage As Integer
    Set(value As Integer)
      SelectedImageIndex = value
    End Set
  End Property

  Public ReadOnly Property Parent As FolderTreeNode
    Get
      ' Hides TreeNode.Parent and yields Nothing both for a root node and for a parent that is a
      ' plain TreeNode rather than a FolderTreeNode.
      Return TryCast(MyBase.Parent, FolderTreeNode)
    End Get
  End Property

  Friend Sub New(Text As String)
    Me.Text = Text
  End Sub

  Friend Sub New(Text As String,
                 sFilePath As String,
                 iIcon As Integer,
                 iIconSelected As Integer,
                 Optional nType As FolderTree.NodeTypes = FolderTree.NodeTypes.Folder)
    Me.Text = Text
    ' The path is trimmed on the way in, so FilePath never carries leading or trailing blanks from
    ' the caller.
    m_FilePath = sFilePath.Trim
    ImageIndex = iIcon
    SelectedImageIndex = iIconSelected
    m_NodeType = nType
  End Sub

End Class

#End Region
