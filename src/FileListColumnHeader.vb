''' <summary>
''' A <see cref="FileList">FileList</see> column header
''' </summary>
Public Class FileListColumnHeader
  Inherits ColumnHeader

  ''' <summary>
  ''' Type of column been sort on.
  ''' </summary>
  Public Enum ColumnTypes as Integer
    ''' <summary>
    ''' A simple string.
    ''' </summary>
    StringBased=0
    ''' <summary>
    ''' A number.
    ''' </summary>
    NumberBased=1
  End Enum

  ''' <summary>
  ''' A header made with the parameterless constructor keeps StringBased.
  ''' </summary>
  Private _ColumnType As ColumnTypes = ColumnTypes.StringBased
  ''' <summary>
  ''' Gets or sets the type of data in the column.
  ''' </summary>
  ''' <value>Only two types of ColumnTypes can be set, NumberBased and StringBased.  The default is StringBased.</value>
  ''' <returns>The type of the <see cref="FileListColumnHeader">FileListColumnHeader</see>.</returns>
  Public Property ColumnType As ColumnTypes
    Get
      Return (_ColumnType)
    End Get
    Set(value As ColumnTypes)
      _ColumnType = value
    End Set
  End Property

  ''' <summary>
  ''' Initalizes the Class
  ''' </summary>
  ''' <remarks>Giving a ColumnType here sets the value to sort on.</remarks>
  Public Sub New(colType As ColumnTypes)

    MyBase.New()

    ' Any ColumnTypes value is accepted as given, including integers that no member defines.
    _ColumnType = colType

  End Sub

  Public Sub New()

    MyBase.New()

  End Sub
End Class
