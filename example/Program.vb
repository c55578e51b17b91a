''' <summary>
''' Does a caller's part: fills the models from rows shaped as the queries return them, prints
''' them, carries a reader through DataContractSerializer and reads each class's table.
''' </summary>
Module Program

  ''' <summary>
  ''' Every column is typed Object, so each cell keeps the value exactly as given: DBNull, a Date, a
  ''' Decimal or a byte array, the way untyped query results arrive.
  ''' </summary>
  Private Function MakeTable(sColumns As String) As DataTable
    Dim dt As New DataTable
    For Each sColumn In sColumns.Split(","c)
      dt.Columns.Add(sColumn, GetType(Object))
    Next
    Return dt
  End Function

  Sub Main()
    Dim dtReaders = MakeTable("id,name,guid,door_id,zone_id,last_ip_address,current_user_id,inactivity_time,last_checked_in_at,logged_in_user_name")
    dtReaders.Rows.Add(1, "Front door", "a1f0", 10, 2, "127.0.0.1", 5, 30, "2026-12-15 08:30", "jsmith")
    ' Every column except id and guid is DBNull, so this row prints the defaults the models fall
    ' back to.
    dtReaders.Rows.Add(2, DBNull.Value, "b2e1", DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value)
    Dim dtLocations = MakeTable("id,reader_id,location_lat_lng,timestamp")
    dtLocations.Rows.Add(1, 1, "51.5;-0.12", New Date(2026, 12, 15, 8, 30, 0))
    ' Uses a comma where the first row uses a semicolon, and has no timestamp, so both separators
    ' and the missing-date case are exercised.
    dtLocations.Rows.Add(2, 2, "-33.8688,151.2093", DBNull.Value)
    Dim dtMaps = MakeTable("id,name,description,height,width,google_map_json,reference_points,clockwise_rotation_to_north_alignment,meters_per_pixel,ba_image")
    dtMaps.Rows.Add(1, "Ground floor", "Lobby and gates", 600, 800, "{}", "", "0", 0.25D, New Byte() {137, 80, 78, 71})
    dtMaps.Rows.Add(2, "Car park", DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value)

    For Each drReader As DataRow In dtReaders.Rows
      ' The True flag also reads the session columns; the tests show that without it
      ' current_user_id and inactivity_time stay 0 and last_checked_in_at stays Nothing.
      Dim oReader As New ReaderData(drReader, True)
      Console.WriteLine($"{oReader.GetSingularName()} {oReader}: door {oReader.door_id}, zone {oReader.zone_id}, status address {oReader.reader_status.last_ip_address}")
    Next
    For Each drLocation As DataRow In dtLocations.Rows
      Dim oLocation As New ReaderLocationData(drLocation)
      Console.WriteLine($"{oLocation.GetSingularName()} of reader {oLocation.reader_id}: latitude {oLocation.GetLatitude()}, longitude {oLocation.GetLongitude()}")
    Next
    For Each drMap As DataRow In dtMaps.Rows
      Dim oMap As New MapData(drMap)
      ' ba_image is Nothing for the NULL image of the second map, so the null-conditional Length
      ' yields Nothing and If falls back to 0.
      Console.WriteLine($"{oMap.GetSingularName()} {oMap}: {oMap.width} x {oMap.height} px, {oMap.meters_per_pixel} m/px, image {If(oMap.ba_image?.Length, 0)} bytes")
    Next

    Dim oSerializer As New DataContractSerializer(GetType(ReaderData))
    Using oStream As New IO.MemoryStream
      oSerializer.WriteObject(oStream, New ReaderData(dtReaders.Rows(0), True))
      ' WriteObject leaves the position at the end of the stream, so it is rewound before
      ' ReadObject reads from it.
      oStream.Position = 0
      ' ReadObject returns Object; the implicit narrowing to ReaderData compiles only with Option
      ' Strict Off.
      Dim oCopy As ReaderData = oSerializer.ReadObject(oStream)
      Console.WriteLine($"Read back through DataContractSerializer: {oCopy} (id {oCopy.id}, door {oCopy.door_id}, user {oCopy.logged_in_user_name})")
    End Using

    For Each oType In {GetType(ReaderData), GetType(ReaderLocationData), GetType(MapData)}
      ' GetCustomAttribute returns Nothing when the attribute is absent, so this line needs each
      ' of the three classes to carry ParentTableAttribute or it throws NullReferenceException.
      Console.WriteLine($"{oType.Name} reads table {oType.GetCustomAttribute(Of ParentTableAttribute)().table_name}")
    Next
  End Sub

End Module
