' Defines three data-contract records, for readers, reader locations and maps, each filled from a
' DataRow by its Fill override together with the inherited BaseData.Fill. Each row-taking
' constructor hands straight to Fill, so a row must carry every column that Fill reads without a
' Columns.Contains guard. ReaderData keeps sync details in a nested ReaderStatusData and has a
' second Fill that adds session columns. ReaderLocationData turns stored coordinate text into
' numbers, and MapData also copies an image blob.
Imports System.Runtime.Serialization
Imports Newtonsoft.Json.Linq
Imports System.Linq

<ParentTable("readers", "name ASC", "name")>
<DataContract>
Public Class ReaderData
  Inherits BaseData

  <NotEmpty, DataMember, MaxStringLength(max_length:=255)> Public name As String
  ''' <summary>
  ''' The -1 initializers on this and the other id fields are what a field keeps when Fill finds its
  ''' column absent from the row.
  ''' </summary>
  <NotEmpty, DataMember> Public door_id As Integer = -1
  <DataMember> Public zone_id As Integer = -1
  <DataMember> Public rfid_reader_id As Integer = -1
  <DataMember> Public guid As String = ""
  <NotEmpty, DataMember> Public profile_id As Integer = -1
  <DataMember> Public external_data_2 As String
  <DataMember> Public external_data_3 As String
  ''' <summary>
  ''' Created with the object, so Fill can set last_synced_at and the other status members without a
  ''' null check.
  ''' </summary>
  <DataMember, FieldNotSynchronized()> Public reader_status As ReaderStatusData = New ReaderStatusData
  ''' <summary>
  ''' Starts at 0, but Fill passes -1 as the NULL fallback, so an absent column leaves 0 while a
  ''' NULL value gives the fallback.
  ''' </summary>
  <DataMember, FieldNotSynchronized(useInSDK:=True)> Public card_and_pin_mode As Integer = 0
  <DataMember, FieldNotSynchronized(useInSDK:=True)> Public timezone_info As String
  <DataMember, FieldNotSynchronized(useInSDK:=True)> Public daylight_savings As Boolean

  <DataMember, FieldNotSynchronized()> Public current_user_id As Integer
  <DataMember, FieldNotSynchronized()> Public inactivity_time As Integer
  <DataMember, FieldNotSynchronized()> Public last_checked_in_at As String
  <DataMember, FieldNotSynchronized()> Public logged_in_user_name As String

  <DataMember, FieldNotSynchronized(useInSDK:=True)>
  Public freedom_name As String = ""
  <DataMember, FieldNotSynchronized(useInSDK:=True)>
  Public freedom_key As String = ""
  <DataMember, FieldNotSynchronized(useInSDK:=True)>
  Public freedom_ip As String = ""
  <DataMember, FieldNotSynchronized(useInSDK:=True)>
  Public freedom_port As String = ""
  <DataMember, FieldNotSynchronized(useInSDK:=True)>
  Public freedom_success As String = ""
  <DataMember, FieldNotSynchronized(useInSDK:=True)>
  Public freedom_response_type As String = ""
  <DataMember, FieldNotSynchronized(useInSDK:=True)>
  Public freedom_relay_sense As Boolean
  <DataMember, FieldNotSynchronized(useInSDK:=True)>
  Public freedom_debug As Boolean

  <DataMember, FieldNotSynchronized()>
  Public freedom_enqueue_requests As Boolean

  <DataMember, FieldNotSynchronized()> Public switch_to_muster As Boolean
  <DataMember, FieldNotSynchronized()> Public muster_mode As Boolean
  <DataMember, FieldNotSynchronized()> Public server_reader As Boolean
  <DataMember, FieldNotSynchronized()> Public external_reader As Boolean
  <DataMember, FieldNotSynchronized(useInSDK:=True)> Public enable_same_zone_entry As Boolean
  <DataMember, FieldNotSynchronized(useInSDK:=True)> Public rfid_entry_mode As Integer
  <DataMember, FieldNotSynchronized(useInSDK:=True)> Public antenna_port As Integer
  <DataMember, FieldNotSynchronized(useInSDK:=True)> Public external_muster_reader_id As Integer
  <DataMember, FieldNotSynchronized(useInSDK:=True)> Public is_external_muster_reader As Boolean
  <DataMember, FieldNotSynchronized(useInSDK:=True)> Public muster_to_zone As Integer
  <DataMember, FieldNotSynchronized(useInSDK:=True)> Public id_scan_license As String
  <DataMember, FieldNotSynchronized(useInSDK:=True)> Public id_scan_mrz_license As String

  <DataMember, FieldNotSynchronized(useInSDK:=True)> Public credential As String = ""

  <DataMember, FieldNotSynchronized()>
  Public update_credential As Boolean

  <DataMember, FieldNotSynchronized()>
  Public clear_credential As Boolean

  ''' <summary>
  ''' Resets door_id to -1, the value its initializer already gives.
  ''' </summary>
  Public Sub New()
    door_id = -1
  End Sub

  Public Sub New(drReader As DataRow)
    Fill(drReader)
  End Sub

  Public Sub New(drReader As DataRow, bFillAdditionalData As Boolean)
    Fill(drReader, bFillAdditionalData)
  End Sub

  ''' <summary>
  ''' Runs the base Fill first, then reads name, guid and door_id without any guard, so the row must
  ''' have those three columns or the DataRow indexer throws. Every other column is checked with
  ''' Columns.Contains, so a narrower query still works and leaves the missing fields at their
  ''' initial values. For example, a row without zone_id leaves zone_id at -1.
  ''' </summary>
  Public Overrides Sub Fill(drReader As DataRow)
    MyBase.Fill(drReader)

    name = NullToString(drReader("name"))
    guid = NullToString(drReader("guid"))
    door_id = NullToInteger(drReader("door_id"), -1)
    If drReader.Table.Columns.Contains("zone_id") Then zone_id = NullToInteger(drReader("zone_id"), -1)
    If drReader.Table.Columns.Contains("rfid_reader_id") Then rfid_reader_id = NullToInteger(drReader("rfid_reader_id"), -1)
    If drReader.Table.Columns.Contains("rfid_entry_mode") Then rfid_entry_mode = NullToInteger(drReader("rfid_entry_mode"), -1)
    If drReader.Table.Columns.Contains("external_data_2") Then external_data_2 = NullToString(drReader("external_data_2"))
    If drReader.Table.Columns.Contains("external_data_3") Then external_data_3 = NullToString(drReader("external_data_3"))
    ' The sync columns go into the nested reader_status object rather than into fields of this
    ' class.
    If drReader.Table.Columns.Contains("last_synced_at") Then reader_status.last_synced_at = NullToDate(drReader("last_synced_at"))
    If drReader.Table.Columns.Contains("last_sync_version") Then reader_status.last_sync_version = NullToString(drReader("last_sync_version"))
    If drReader.Table.Columns.Contains("last_ip_address") Then reader_status.last_ip_address = NullToString(drReader("last_ip_address"))
    If drReader.Table.Columns.Contains("profile_id") Then profile_id = NullToInteger(drReader("profile_id"), -1)
    If drReader.Table.Columns.Contains("timezone_info") Then timezone_info = NullToString(drReader("timezone_info"))
    If drReader.Table.Columns.Contains("daylight_savings") Then daylight_savings = NullToBoolean(drReader("daylight_savings"))
    If drReader.Table.Columns.Contains("freedom_name") Then freedom_name = NullToString(drReader("freedom_name"))
    If drReader.Table.Columns.Contains("freedom_key") Then freedom_key = NullToString(drReader("freedom_key"))
    If drReader.Table.Columns.Contains("freedom_ip") Then freedom_ip = NullToString(drReader("freedom_ip"))
    If drReader.Table.Columns.Contains("freedom_port") Then freedom_port = NullToString(drReader("freedom_port"))
    If drReader.Table.Columns.Contains("freedom_success") Then freedom_success = NullToString(drReader("freedom_success"))
    If drReader.Table.Columns.Contains("freedom_response_type") Then freedom_response_type = NullToString(drReader("freedom_response_type"))
    If drReader.Table.Columns.Contains("freedom_relay_sense") Then freedom_relay_sense = NullToBoolean(drReader("freedom_relay_sense"))
    If drReader.Table.Columns.Contains("freedom_debug") Then freedom_debug = NullToBoolean(drReader("freedom_debug"))
    If drReader.Table.Columns.Contains("freedom_enqueue_requests") Then freedom_enqueue_requests = NullToBoolean(drReader("freedom_enqueue_requests"))
    If drReader.Table.Columns.Contains("switch_to_muster") Then switch_to_muster = NullToBoolean(drReader("switch_to_muster"))
    If drReader.Table.Columns.Contains("muster_mode") Then muster_mode = NullToBoolean(drReader("muster_mode"))
    If drReader.Table.Columns.Contains("server_reader") Then server_reader = NullToBoolean(drReader("server_reader"))
    If drReader.Table.Columns.Contains("external_reader") Then external_reader = NullToBoolean(drReader("external_reader"))
    If drReader.Table.Columns.Contains("credential") Then credential = NullToString(drReader("credential"))
    If drReader.Table.Columns.Contains("enable_same_zone_entry") Then enable_same_zone_entry = NullToBoolean(drReader("enable_same_zone_entry"))
    If drReader.Table.Columns.Contains("external_muster_reader_id") Then external_muster_reader_id = NullToInteger(drReader("external_muster_reader_id"), -1)
    If drReader.Table.Columns.Contains("is_external_muster_reader") Then is_external_muster_reader = NullToBoolean(drReader("is_external_muster_reader"))
    If drReader.Table.Columns.Contains("muster_to_zone") Then muster_to_zone = NullToInteger(drReader("muster_to_zone"), -1)
    If drReader.Table.Columns.Contains("card_and_pin_mode") Then card_and_pin_mode = NullToInteger(drReader("card_and_pin_mode"), -1)
    If drReader.Table.Columns.Contains("antenna_port") Then antenna_port = NullToInteger(drReader("antenna_port"), -1)
    If drReader.Table.Columns.Contains("id_scan_license") Then id_scan_license = NullToString(drReader("id_scan_license"))
    If drReader.Table.Columns.Contains("id_scan_mrz_license") Then id_scan_mrz_license = NullToString(drReader("id_scan_mrz_license"))
  End Sub

  ''' <summary>
  ''' The base overload is called first through the overridable Fill, so the standard columns are
  ''' always loaded before the session columns.
  ''' </summary>
  Public Overloads Sub Fill(drReader As DataRow, bFillAdditionalData As Boolean)
    Fill(drReader)

    ' These four columns have no Columns.Contains guard, so pass True only for rows whose query
    ' includes current_user_id, inactivity_time, last_checked_in_at and logged_in_user_name.
    If bFillAdditionalData Then
      current_user_id = NullToInteger(drReader("current_user_id"), -1)
      inactivity_time = NullToInteger(drReader("inactivity_time"), -1)
      last_checked_in_at = NullToString(drReader("last_checked_in_at"), "")
      logged_in_user_name = NullToString(drReader("logged_in_user_name"))
    End If
  End Sub

  ''' <summary>
  ''' Returns Nothing when the row's name is NULL, as NullToString maps NULL to Nothing.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return name
  End Function

  Public Overrides Function GetSingularName() As String
    ' The singular and plural overrides return fixed display names for this record type.
    Return "Reader"
  End Function

  Public Overrides Function GetPluralName() As String
    Return "Readers"
  End Function

End Class

<ParentTable("reader_locations", "", "name")>
<DataContract>
Public Class ReaderLocationData
  Inherits BaseData

  <DataMember> Public reader_id As Integer = -1
  ''' <summary>
  ''' Holds latitude and longitude as text joined by a comma, the form that Fill produces and that
  ''' GetLatitude and GetLongitude split.
  ''' </summary>
  <DataMember> Public location_lat_lng As String = ""
  <DataMember> Public timestamp As DateTime

  ''' <summary>
  ''' Requires location_lat_lng to hold at least one number before any comma. An empty string
  ''' makes Double.Parse throw FormatException. The comma separates latitude and longitude, so the
  ''' numbers always write the decimal point as '.' and are parsed with the invariant culture.
  ''' </summary>
  Public Function GetLatitude() As Double
    Return Double.Parse(location_lat_lng.Split(",")(0), Globalization.CultureInfo.InvariantCulture)
  End Function

  ''' <summary>
  ''' Reads the part after the first comma. A value with no comma, such as "51.5", splits into one
  ''' element, so indexing (1) throws IndexOutOfRangeException.
  ''' </summary>
  Public Function GetLongitude() As Double
    Return Double.Parse(location_lat_lng.Split(",")(1), Globalization.CultureInfo.InvariantCulture)
  End Function

  Public Sub New()
  End Sub

  Public Sub New(drReaderLocation As DataRow)
    Fill(drReaderLocation)
  End Sub

  ''' <summary>
  ''' reader_id and location_lat_lng are read without a guard, while timestamp is optional. Unlike
  ''' the other types here, this Fill runs the base Fill after its own fields.
  ''' </summary>
  Public Overrides Sub Fill(drReaderLocation As DataRow)
    reader_id = NullToInteger(drReaderLocation("reader_id"), -1)
    ' Semicolons become commas, so both separators give the same result. For example, "51.5;-0.12"
    ' is stored as "51.5,-0.12", and then GetLatitude returns 51.5 and GetLongitude returns -0.12.
    location_lat_lng = NullToString(drReaderLocation("location_lat_lng"), "").Replace(";", ",")
    If drReaderLocation.Table.Columns.Contains("timestamp") Then timestamp = NullToDate(drReaderLocation("timestamp"))

    MyBase.Fill(drReaderLocation)
  End Sub

  Public Overrides Function GetSingularName() As String
    Return "Reader Location"
  End Function

  Public Overrides Function GetPluralName() As String
    Return "Reader Locations"
  End Function

End Class


<ParentTable("maps", "created_at ASC", "name")>
<DataContract>
Public Class MapData
  Inherits BaseData

  <DataMember> Public name As String
  <DataMember> Public description As String
  <DataMember> Public height As Decimal
  <DataMember> Public width As Decimal
  <DataMember> Public google_map_json As String
  <DataMember> Public reference_points As String
  <DataMember> Public clockwise_rotation_to_north_alignment As String
  <DataMember> Public meters_per_pixel As Decimal
  <DataMember> Public ba_image As Byte()

  Public Sub New()

  End Sub

  Public Sub New(dr As DataRow)
    Fill(dr)
  End Sub

  ''' <summary>
  ''' Returns the name that Fill reads with "" as its NULL fallback.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return name
  End Function

  ''' <summary>
  ''' Runs the base Fill first and then reads every column, including ba_image, without a
  ''' Columns.Contains guard, so the row must contain all of them.
  ''' </summary>
  Public Overrides Sub Fill(dr As DataRow)

    MyBase.Fill(dr)

    name = NullToString(dr("name"), "")
    description = NullToString(dr("description"), "")
    ' Height and width go through NullToInteger with -1 as the fallback, and the Integer result is
    ' widened into the Decimal field. meters_per_pixel goes through NullToDecimal instead.
    height = NullToInteger(dr("height"), -1)
    width = NullToInteger(dr("width"), -1)
    google_map_json = NullToString(dr("google_map_json"), "")
    reference_points = NullToString(dr("reference_points"), "")
    clockwise_rotation_to_north_alignment = NullToString(dr("clockwise_rotation_to_north_alignment"), "")
    meters_per_pixel = NullToDecimal(dr("meters_per_pixel"), -1)

    ' Cleared first so that refilling an existing object from a row with no image does not keep
    ' the earlier bytes.
    ba_image = Nothing
    ' A NULL database value arrives as DBNull.Value, not Nothing, so both are checked before the
    ' cast.
    If dr("ba_image") IsNot Nothing AndAlso dr("ba_image") IsNot DBNull.Value Then
      Try
        ' CType throws InvalidCastException if the column holds something other than a byte array.
        ' The catch then leaves ba_image as Nothing instead of letting Fill fail.
        ba_image = CType(dr("ba_image"), Byte())
      Catch ex As Exception
        ba_image = Nothing
      End Try
    End If

  End Sub

  Public Overrides Function GetSingularName() As String
    Return "Map"
  End Function

  Public Overrides Function GetPluralName() As String
    Return "Maps"
  End Function

End Class
