' Plain data holder for one mobile device app: its id, name, version and entry date, with no
' behavior.
Option Explicit On

Public Class ManagedMobileDeviceApp
    Implements IManagedMobileDeviceApp


    Public Property AppId As Integer Implements IManagedMobileDeviceApp.AppId
    Public Property AppName As String Implements IManagedMobileDeviceApp.AppName
    Public Property AppVersion As String Implements IManagedMobileDeviceApp.AppVersion
    Public Property Entered As Date Implements IManagedMobileDeviceApp.Entered

End Class
