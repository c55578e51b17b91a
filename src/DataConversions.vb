''' <summary>
''' Conversions of database values, where NULL arrives as DBNull or Nothing. Other values go
''' through VB's own conversions, so an SByte flag, a Long key or a Decimal converts.
''' </summary>
Public Module DataConversions

  Private Function IsNull(oValue As Object) As Boolean
    Return oValue Is Nothing OrElse IsDBNull(oValue)
  End Function

  ''' <summary>
  ''' NULL gives sDefault, which is Nothing when none is given.
  ''' </summary>
  Public Function NullToString(oValue As Object, Optional sDefault As String = Nothing) As String
    If IsNull(oValue) Then Return sDefault
    Return CStr(oValue)
  End Function

  Public Function NullToInteger(oValue As Object, iDefault As Integer) As Integer
    If IsNull(oValue) Then Return iDefault
    Return CInt(oValue)
  End Function

  Public Function NullToDecimal(oValue As Object, dDefault As Decimal) As Decimal
    If IsNull(oValue) Then Return dDefault
    Return CDec(oValue)
  End Function

  Public Function NullToBoolean(oValue As Object) As Boolean
    If IsNull(oValue) Then Return False
    Return CBool(oValue)
  End Function

  Public Function NullToDate(oValue As Object) As Date
    If IsNull(oValue) Then Return Nothing
    Return CDate(oValue)
  End Function

End Module
