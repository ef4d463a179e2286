Public Class ItemActivateEventArgs
    Friend m_item As FileListItem

    Public Sub New(ByVal item As FileListItem)
        m_item = item
    End Sub
    ''' <summary>
    ''' The file item that was activated.
    ''' </summary>
    Public ReadOnly Property Item() As FileListItem
        Get
            Return m_item
        End Get
    End Property
End Class
