''' <summary>
''' Describes one app on a mobile device: id, name, version and entry time.
''' </summary>
Public Interface IManagedMobileDeviceApp
    Property AppId As Integer
    Property AppName As String
    Property AppVersion As String
    Property Entered() As DateTime
End Interface
