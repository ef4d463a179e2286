Public Class FolderChangedEventArgs
    Friend m_folder As String

    Public Sub New(ByVal folder As String)
        m_folder = folder
    End Sub
    ''' <summary>
    ''' The folder the list now shows.
    ''' </summary>
    Public ReadOnly Property Folder() As String
        Get
            Return m_folder
        End Get
    End Property
End Class
