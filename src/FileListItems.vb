' Sorts and stores the entries of a FileList. FileListSorter orders ListViewItems with folders
' grouped before or after files, ".." kept at the top in ascending order, and number-based columns
' compared numerically. FileListSelectedItems and FileListItems are typed views: their members
' return FileListItem, and they can look items up by full path. FileListItem keeps one full path
' and derives its name, extension, parent folder and size from it, so the path must end in a
' backslash for every kind but File.
Imports System.IO
Imports System.ComponentModel


''' <summary>
''' This class helps determine which direction an item should be sorted in.
''' </summary>
Public Class FileListSorter
    Implements IComparer

    '
    ' Field: Column to sort, can change this...initialize with zero-based index
    '
    Private _ColumnToSort As Integer = -1
    '
    ' Field: Order of sort to apply (Ascending or Descending...can change this
    Private _OrderOfSort As SortOrder
    Private _ObjectCompare As CaseInsensitiveComparer
    Private _Type As ItemTypes = ItemTypes.tString

    Private _Owner As FileList

    Private Enum ItemTypes
        tString
        tInt
    End Enum

    '
    ' Required methods
    '
    Public Sub New(ByVal Owner As FileList)
        ' Starts on column 0, ascending, with _Type left as text, because the Column setter is not
        ' run here.
        _Owner = Owner
        _ColumnToSort = 0
        _OrderOfSort = SortOrder.Ascending
        _ObjectCompare = New CaseInsensitiveComparer
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim lngResult As Integer
        Dim lstX As ListViewItem
        Dim lstY As ListViewItem
        lstX = CType(x, ListViewItem)
        lstY = CType(y, ListViewItem)
        '*** first sort folders 
        Dim xFolderB As Boolean
        Dim yFolderB As Boolean
        ' A row whose second column is empty counts as a folder.
        xFolderB = (lstX.SubItems(1).Text = "")
        yFolderB = (lstY.SubItems(1).Text = "")
        '** folder
        If (yFolderB And Not xFolderB) Then
            ' y is a folder and x is a file. In ascending order x goes after y, so folders come
            ' first; descending puts them last.
            If (_OrderOfSort = SortOrder.Ascending) Then Return 1 Else Return -1
        End If
        '** FILE
        If (Not yFolderB And xFolderB) Then
            If (_OrderOfSort = SortOrder.Ascending) Then Return -1 Else Return 1
        End If
        '' HANDLE DOTDOT special case
        If (xFolderB And yFolderB) Then
            ' ".." sorts first in ascending order and last in descending order, ahead of the
            ' column comparison.
            If (lstX.Text = "..") Then
                If (_OrderOfSort = SortOrder.Descending) Then
                    Return 1
                Else
                    Return -1
                End If
            End If
            If (lstY.Text = "..") Then
                If (_OrderOfSort = SortOrder.Descending) Then
                    Return -1
                Else
                    Return 1
                End If
            End If
        End If


        If (_Type = ItemTypes.tInt) Then
            Dim sX As String = lstX.SubItems(_ColumnToSort).Text
            Dim sY As String = lstY.SubItems(_ColumnToSort).Text
            Try
                ' Sizes such as "12 KB" and "9 KB" become "0000000012.00" and "0000000009.00".
                ' Plain string order would put "12" before "9"; zero-padding makes string order
                ' match number order. If a value cannot be parsed, the catch leaves both raw texts
                ' to be compared.
                Dim iX As Decimal = Convert.ToDecimal(sX.Replace(" KB", ""))
                Dim iY As Decimal = Convert.ToDecimal(sY.Replace(" KB", ""))
                sX = Format(iX, "000000000#.00")
                sY = Format(iY, "000000000#.00")
            Catch
            End Try
            If (_OrderOfSort = SortOrder.Ascending) Then
                Return String.Compare(sX, sY) '' weird but works for now.
            Else
                Return String.Compare(sY, sX)
            End If

        End If
        ' Text columns compare without regard to case; SortOrder.None makes every pair equal.
        lngResult = _ObjectCompare.Compare(lstX.SubItems(_ColumnToSort).Text, lstY.SubItems(_ColumnToSort).Text)
        '
        ' Return the proper value...
        '
        If (_OrderOfSort = SortOrder.Ascending) Then
            Return (lngResult)
        ElseIf (_OrderOfSort = SortOrder.Descending) Then
            Return (-lngResult)
        Else
            Return (0)
        End If
    End Function

    Public Property Column() As Integer
        Get
            Return _ColumnToSort
        End Get
        Set(ByVal Value As Integer)
            _ColumnToSort = Value
            ' Looks up the owner's column at this index, so the index must be valid and the
            ' columns must already exist. The column's type picks numeric or text comparison for
            ' later Compare calls.
            If _Owner.Columns(Value).ColumnType = FileListColumnHeader.ColumnTypes.NumberBased Then
                _Type = ItemTypes.tInt
            Else
                _Type = ItemTypes.tString
            End If
        End Set
    End Property

    Public Property Order() As SortOrder
        Get
            Return _OrderOfSort
        End Get
        Set(ByVal Value As SortOrder)
            _OrderOfSort = Value
        End Set
    End Property
End Class
''' <summary>
''' A selection collection whose members are FileListItem.
''' </summary>
Public Class FileListSelectedItems
    Inherits ListView.SelectedListViewItemCollection
    Friend Sub New(ByVal w As ListView)
        MyBase.New(w)
    End Sub
    Public Overloads Default ReadOnly Property Item(ByVal Index As Integer) As FileListItem
        Get
            ' The cast throws if a selected item is not a FileListItem.
            Return CType(MyBase.Item(Index), FileListItem)
        End Get
    End Property
    Public Overloads Default ReadOnly Property Item(ByVal FullName As String) As FileListItem
        Get
            ' The lookup ignores case and returns Nothing when no selected item has this full
            ' path.
            FullName = FullName.ToLower()

            Dim e As System.Collections.IEnumerator = MyBase.GetEnumerator()
            While (e.MoveNext)
                Dim item1 As FileListItem = CType(e.Current, FileListItem)
                If (item1.FullName.ToLower = FullName) Then
                    Return item1
                End If
            End While

            Return Nothing
        End Get
    End Property
End Class

Public Class FileListItems
    Inherits ListView.ListViewItemCollection
    Implements IEnumerable
    ' Mono gives a collection made with New its own list, so every member works on the owner's.
    Private _Owner As ListView
    Friend Sub New(ByVal w As ListView)
        MyBase.New(w)
        _Owner = w
    End Sub
    ''' <summary>
    ''' Each member forwards to the owner's own Items, so adds, removes and lookups all act on the
    ''' list that is shown.
    ''' </summary>
    Public Overloads Sub Remove(ByVal Item As FileListItem)
        _Owner.Items.Remove(Item)
    End Sub
    Public Overloads Sub RemoveAt(ByVal Index As Integer)
        _Owner.Items.RemoveAt(Index)
    End Sub
    Public Overloads Sub AddRange(ByVal values() As FileListItem)
        _Owner.Items.AddRange(values)
    End Sub
    Public Overloads Sub Add(ByVal fli As FileListItem)
        _Owner.Items.Add(fli)
    End Sub
    Public Shadows ReadOnly Property Count() As Integer
        Get
            Return _Owner.Items.Count
        End Get
    End Property
    ''' <summary>
    ''' Shadowed so that the string indexer below walks the owner's items.
    ''' </summary>
    Public Shadows Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _Owner.Items.GetEnumerator()
    End Function
    Public Overloads Default ReadOnly Property Item(ByVal Index As Integer) As FileListItem
        Get
            Return CType(_Owner.Items(Index), FileListItem)
        End Get
    End Property
    ''' <summary>
    ''' Returns the first item whose FullName matches regardless of case, or Nothing.
    ''' </summary>
    Public Overloads Default ReadOnly Property Item(ByVal FullName As String) As FileListItem
        Get
            FullName = FullName.ToLower()

            Dim e As System.Collections.IEnumerator = GetEnumerator()
            While (e.MoveNext)
                Dim item1 As FileListItem = CType(e.Current, FileListItem)
                If (item1.FullName.ToLower = FullName) Then
                    Return item1
                End If
            End While

            Return Nothing
        End Get
    End Property
End Class
Public Class FileListItem
    Inherits ListViewItem

    Friend m_FullName As String = ""
    Enum ItemTypes
        File
        Folder
        Drive
        FolderUp
    End Enum
    Private m_Type As ItemTypes
    ''' <summary>
    ''' Gives only display text: the full path stays empty and the type stays File, the enum's
    ''' default.
    ''' </summary>
    Friend Sub New(ByVal txt As String)
        MyBase.Text = txt
    End Sub
    Friend Sub New(ByVal DisplayName As String, ByVal Full As String, ByVal sDate As String, ByVal eType As ItemTypes, ByVal iIcon As Integer)
        MyBase.ImageIndex = iIcon
        MyBase.Text = DisplayName
        m_Type = eType
        ' Folders, drives and ".." entries always end in a backslash. For example, "C:\data"
        ' becomes "C:\data\", and Name and ParentDir depend on this.
        If (eType <> ItemTypes.File) Then
            If (Not Full.EndsWith("\")) Then
                Full = Full + "\"
            End If

        End If
        m_FullName = Full
    End Sub

    Public ReadOnly Property DateModified() As String
        Get
            ' The fourth column must exist.
            Return SubItems(3).Text
        End Get
    End Property

    Public ReadOnly Property Extension() As String
        Get
            Dim ext As String = ""
            Dim index As Integer
            ' Taken from Name, so "a.txt" gives ".txt", ".hidden" gives ".hidden", and a name
            ' without a dot gives "".
            index = Name.LastIndexOf("."c)
            If (index <> -1) Then
                ext = Name.Substring(index)
            End If
            Return ext
        End Get
    End Property
    ''' <summary>
    ''' A fully qualified activation path (locally or globally 
    ''' unique) to the file associated with this node.
    ''' </summary>
    Public ReadOnly Property FullName() As String
        Get
            Return m_FullName
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Dim aElements As String()
            Dim iLast As Integer

            ' "C:\data\a.txt" splits to {"C:", "data", "a.txt"} and gives "a.txt". "C:\data\"
            ' splits to {"C:", "data", ""}, so the element before the empty last one, "data", is
            ' returned.
            aElements = m_FullName.Split(New Char() {"\"c})
            iLast = aElements.GetUpperBound(0)

            If (m_FullName.EndsWith("\")) Then
                Return aElements(iLast - 1)
            End If

            Return aElements(iLast)
        End Get
    End Property
    Public ReadOnly Property ParentDir() As String
        Get
            If (m_Type = ItemTypes.File) Then
                ' A file's parent is everything before its last backslash: "C:\data\a.txt" gives
                ' "C:\data", with no trailing backslash.
                Dim iIndex As Integer = m_FullName.LastIndexOf("\")
                Return m_FullName.Substring(0, iIndex)
            ElseIf (m_Type = ItemTypes.Drive) Then
                Return ""
            Else
                If (m_FullName.EndsWith(":\")) Then
                    ' c:\ is in the root dir, it has no parent
                    Return ""
                End If
                ' Skips the trailing backslash and cuts at the one before it. "C:\data\sub\" gives
                ' "C:\data", and "C:\data\" gives "C:".
                Dim iIndex As Integer = m_FullName.LastIndexOf("\")
                iIndex = m_FullName.LastIndexOf("\", iIndex - 1)
                Return m_FullName.Substring(0, iIndex)
            End If
        End Get
    End Property
    Public ReadOnly Property Size() As Long
        Get
            If (m_Type = ItemTypes.File) Then

                ' Reads the length from disk on every call. FileInfo.Length throws if the file no
                ' longer exists.
                Dim fi As New FileInfo(m_FullName)
                Return fi.Length
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property Type() As ItemTypes
        Get
            Return m_Type
        End Get
    End Property

End Class
