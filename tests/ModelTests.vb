''' <summary>
''' Checks the record classes against rows that MakeRow builds with Object-typed columns, so each
''' value arrives untyped, as a query would hand it over. The tests fill ReaderData,
''' ReaderLocationData and MapData and assert several things: the defaults for NULL, the values kept
''' when the row lacks a column, and the singular and plural names. They also send records through
''' DataContractSerializer and read, by reflection, the attributes that describe tables and fields.
''' One test changes the current culture, so it restores that culture in Finally to keep the other
''' tests unaffected.
''' </summary>
Public Class ModelTests

  ''' <summary>
  ''' One row shaped as a query returns it, from pairs of column name and value.
  ''' </summary>
  Private Shared Function MakeRow(ParamArray aPairs As Object()) As DataRow
    Dim dt As New DataTable
    Dim lstValues As New List(Of Object)
    ' Steps through name and value pairs; for example ("id", 7, "name", "x") gives columns id and
    ' name and the row {7, "x"}. An odd count makes aPairs(i + 1) throw IndexOutOfRangeException.
    For i = 0 To aPairs.Length - 1 Step 2
      dt.Columns.Add(CStr(aPairs(i)), GetType(Object))
      lstValues.Add(aPairs(i + 1))
    Next
    ' Rows.Add returns the new row still attached to dt, so Fill can check dr.Table.Columns for
    ' the columns it reads.
    Return dt.Rows.Add(lstValues.ToArray())
  End Function

  <Fact>
  Public Sub FillsReaderFromReadersRow()
    Dim dtSynced As New Date(2026, 12, 1, 8, 30, 0)
    ' The Long id and SByte flag check that the conversions accept types other than Integer and
    ' Boolean.
    Dim oReader As New ReaderData(MakeRow("id", 7L, "name", "Front door", "guid", "g-1", "door_id", 3,
      "zone_id", DBNull.Value, "card_and_pin_mode", DBNull.Value, "daylight_savings", CSByte(1),
      "freedom_name", DBNull.Value, "last_synced_at", dtSynced, "last_sync_version", "2.1",
      "last_ip_address", "127.0.0.1"))

    Assert.Equal(7, oReader.id)
    Assert.Equal("Front door", oReader.ToString())
    Assert.Equal("g-1", oReader.guid)
    Assert.Equal(3, oReader.door_id)
    Assert.Equal(-1, oReader.zone_id)
    Assert.Equal(-1, oReader.card_and_pin_mode)
    Assert.True(oReader.daylight_savings)
    Assert.Null(oReader.freedom_name)
    ' Columns the row lacks keep their initializers.
    Assert.Equal(-1, oReader.rfid_reader_id)
    Assert.Equal(0, oReader.rfid_entry_mode)
    Assert.Equal("", oReader.credential)
    Assert.Equal(dtSynced, oReader.reader_status.last_synced_at)
    Assert.Equal("2.1", oReader.reader_status.last_sync_version)
    Assert.Equal("127.0.0.1", oReader.reader_status.last_ip_address)
    Assert.Equal("Reader", oReader.GetSingularName())
    Assert.Equal("Readers", oReader.GetPluralName())
  End Sub

  <Fact>
  Public Sub FillsReaderSessionDataOnlyWithTheFlag()
    Dim drReader = MakeRow("name", DBNull.Value, "guid", "g-2", "door_id", DBNull.Value,
      "current_user_id", DBNull.Value, "inactivity_time", DBNull.Value,
      "last_checked_in_at", DBNull.Value, "logged_in_user_name", DBNull.Value)

    ' With the flag set, NULL session columns become -1, -1 and an empty string, while NULL
    ' logged_in_user_name stays Nothing.
    Dim oReader As New ReaderData(drReader, True)
    Assert.Null(oReader.ToString())
    Assert.Equal(-1, oReader.door_id)
    Assert.Equal(-1, oReader.current_user_id)
    Assert.Equal(-1, oReader.inactivity_time)
    Assert.Equal("", oReader.last_checked_in_at)
    Assert.Null(oReader.logged_in_user_name)

    ' Without the flag the session columns are not read, so the fields keep their initial 0, 0 and
    ' Nothing.
    oReader = New ReaderData(drReader, False)
    Assert.Equal(0, oReader.current_user_id)
    Assert.Equal(0, oReader.inactivity_time)
    Assert.Null(oReader.last_checked_in_at)
  End Sub

  <Fact>
  Public Sub LocatesReaderWithEitherSeparator()
    For Each sLatLng In {"51.5;-0.12", "51.5,-0.12"}
      Dim oLocation As New ReaderLocationData(MakeRow("reader_id", 4, "location_lat_lng", sLatLng))
      Assert.Equal(51.5, oLocation.GetLatitude())
      Assert.Equal(-0.12, oLocation.GetLongitude())
      Assert.Equal(4, oLocation.reader_id)
      ' The row has no id column, so BaseData.Fill leaves -1; the missing timestamp is
      ' Date.MinValue, the value NullToDate returns for NULL.
      Assert.Equal(-1, oLocation.id)
      Assert.Equal(Date.MinValue, oLocation.timestamp)
    Next

    Dim dtAt As New Date(2026, 12, 2, 9, 0, 0)
    Dim oTimed As New ReaderLocationData(MakeRow("id", 9, "reader_id", 4, "location_lat_lng", "51.5", "timestamp", dtAt))
    Assert.Equal(9, oTimed.id)
    Assert.Equal(dtAt, oTimed.timestamp)
    ' "51.5" has no separator, so there is no second part to read for the longitude.
    Assert.Throws(Of IndexOutOfRangeException)(Function() oTimed.GetLongitude())
    Assert.Equal("Reader Location", oTimed.GetSingularName())
    Assert.Equal("Reader Locations", oTimed.GetPluralName())

    Dim oUnplaced As New ReaderLocationData(MakeRow("reader_id", 5, "location_lat_lng", DBNull.Value))
    Assert.Equal("", oUnplaced.location_lat_lng)
  End Sub

  <Fact>
  Public Sub LocatesReaderUnderCommaDecimalCulture()
    Dim oCulture = Globalization.CultureInfo.CurrentCulture
    ' Under a culture whose decimal separator is a comma, the expected 51.5 and -0.12 show that
    ' the coordinates are parsed independently of the current culture.
    Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
    Try
      Dim oLocation As New ReaderLocationData(MakeRow("reader_id", 4, "location_lat_lng", "51.5;-0.12"))
      Assert.Equal(51.5, oLocation.GetLatitude())
      Assert.Equal(-0.12, oLocation.GetLongitude())
    Finally
      ' The culture is set for the whole thread, so it is restored even when an assertion fails.
      Globalization.CultureInfo.CurrentCulture = oCulture
    End Try
  End Sub

  <Fact>
  Public Sub LoadsMapWithItsImage()
    Dim aImage = New Byte() {1, 2, 3}
    Dim drMap = MakeRow("id", 2, "name", "Ground floor", "description", DBNull.Value, "height", 600, "width", 800,
      "google_map_json", DBNull.Value, "reference_points", DBNull.Value,
      "clockwise_rotation_to_north_alignment", DBNull.Value, "meters_per_pixel", 0.25D, "ba_image", aImage)

    Dim oMap As New MapData(drMap)
    Assert.Equal("Ground floor", oMap.ToString())
    Assert.Equal("", oMap.description)
    Assert.Equal(600D, oMap.height)
    Assert.Equal(0.25D, oMap.meters_per_pixel)
    Assert.Equal(aImage, oMap.ba_image)
    Assert.Equal("Map", oMap.GetSingularName())
    Assert.Equal("Maps", oMap.GetPluralName())

    For Each sColumn In {"name", "height", "width", "meters_per_pixel", "ba_image"}
      drMap(sColumn) = DBNull.Value
    Next
    oMap.Fill(drMap)
    Assert.Equal("", oMap.name)
    ' NULL numeric columns become -1 and a NULL name becomes an empty string; the Decimal literals
    ' match the Decimal fields.
    Assert.Equal(-1D, oMap.height)
    Assert.Equal(-1D, oMap.width)
    Assert.Equal(-1D, oMap.meters_per_pixel)
    Assert.Null(oMap.ba_image)

    drMap("ba_image") = "not bytes"
    ' A value that is not a byte array also leaves ba_image Nothing instead of throwing.
    oMap.Fill(drMap)
    Assert.Null(oMap.ba_image)
  End Sub

  Private Shared Function RoundTrip(Of T)(oRecord As T) As T
    Dim oSerializer As New DataContractSerializer(GetType(T))
    Using oStream As New IO.MemoryStream
      oSerializer.WriteObject(oStream, oRecord)
      oStream.Position = 0
      Return DirectCast(oSerializer.ReadObject(oStream), T)
    End Using
  End Function

  <Fact>
  Public Sub CarriesRecordsThroughDataContractSerializer()
    Dim oReader = RoundTrip(New ReaderData(MakeRow("id", 7, "name", "Front door", "guid", "g-1", "door_id", 3,
      "last_ip_address", "127.0.0.1")))
    Assert.Equal(7, oReader.id)
    Assert.Equal("Front door", oReader.name)
    Assert.Equal(3, oReader.door_id)
    Assert.Equal("127.0.0.1", oReader.reader_status.last_ip_address)

    ' Built with an initializer and no row, so only the fields set here carry values through the
    ' round trip.
    Dim oMap = RoundTrip(New MapData With {.id = 2, .name = "Ground floor", .ba_image = New Byte() {1, 2, 3}})
    Assert.Equal(2, oMap.id)
    Assert.Equal("Ground floor", oMap.name)
    Assert.Equal(New Byte() {1, 2, 3}, oMap.ba_image)
  End Sub

  <Fact>
  Public Sub DescribesTablesAndFieldsToDataLayer()
    Dim oTable = GetType(ReaderData).GetCustomAttribute(Of ParentTableAttribute)()
    Assert.Equal("readers", oTable.table_name)
    Assert.Equal("name ASC", oTable.order_by)
    Assert.Equal("name", oTable.display_column)

    Dim oName = GetType(ReaderData).GetField("name")
    Assert.NotNull(oName.GetCustomAttribute(Of NotEmptyAttribute)())
    Assert.Equal(255, oName.GetCustomAttribute(Of MaxStringLengthAttribute)().max_length)
    Assert.True(GetType(ReaderData).GetField("freedom_name").GetCustomAttribute(Of FieldNotSynchronizedAttribute)().useInSDK)
    ' reader_status carries FieldNotSynchronized with useInSDK False, while freedom_name carries
    ' it with useInSDK True.
    Assert.False(GetType(ReaderData).GetField("reader_status").GetCustomAttribute(Of FieldNotSynchronizedAttribute)().useInSDK)
  End Sub

End Class
