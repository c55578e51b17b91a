''' <summary>
''' What a reader last reported when it synchronized, kept in ReaderData.reader_status.
''' </summary>
<DataContract>
Public Class ReaderStatusData

  <DataMember> Public last_synced_at As Date
  <DataMember> Public last_sync_version As String
  <DataMember> Public last_ip_address As String

End Class
