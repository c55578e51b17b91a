''' <summary>
''' Names the table that a class is read from, the order its rows are listed in and the column
''' that is shown for a row.
''' </summary>
Public Class ParentTableAttribute
  Inherits Attribute

  Public ReadOnly table_name As String
  Public ReadOnly order_by As String
  Public ReadOnly display_column As String

  Public Sub New(sTableName As String, sOrderBy As String, sDisplayColumn As String)
    table_name = sTableName
    order_by = sOrderBy
    display_column = sDisplayColumn
  End Sub

End Class

''' <summary>
''' Marks a field that must hold a value.
''' </summary>
Public Class NotEmptyAttribute
  Inherits Attribute
End Class

''' <summary>
''' The most characters that a string field may hold.
''' </summary>
Public Class MaxStringLengthAttribute
  Inherits Attribute

  Public max_length As Integer

End Class

''' <summary>
''' Marks a field that is not synchronized to the readers; useInSDK says whether the SDK uses it.
''' </summary>
Public Class FieldNotSynchronizedAttribute
  Inherits Attribute

  Public useInSDK As Boolean

End Class
