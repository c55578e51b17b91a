''' <summary>
''' The base of every record: its key, filled from the row, and the names it is shown under.
''' </summary>
<DataContract>
Public MustInherit Class BaseData

  <DataMember> Public id As Integer = -1

  ''' <summary>
  ''' Fills id, which is -1 when the row has no id column or it is NULL.
  ''' </summary>
  Public Overridable Sub Fill(dr As DataRow)
    id = -1
    If dr.Table.Columns.Contains("id") Then id = NullToInteger(dr("id"), -1)
  End Sub

  Public MustOverride Function GetSingularName() As String

  Public MustOverride Function GetPluralName() As String

End Class
