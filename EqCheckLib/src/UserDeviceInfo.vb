' Copies device details from MAUI's DeviceInfo into shared strings once, when the type
' initializes, so later reads return that snapshot.
Imports Microsoft.Maui.Devices

Public Class UserDeviceInfo
    ''' <summary>
    ''' AppId1, AppId2 and Platform all start as the same platform name; being settable, callers may
    ''' overwrite each one separately.
    ''' </summary>
    Public Shared Property AppId1 As String = DeviceInfo.Current.Platform.ToString()
    Public Shared Property AppId2 As String = DeviceInfo.Current.Platform.ToString()

    Public Shared Property ID As String = DeviceInfo.Current.Name
    Public Shared Property Model As String = DeviceInfo.Current.Model
    Public Shared Property Platform As String = DeviceInfo.Current.Platform.ToString()
    Public Shared Property Version As String = DeviceInfo.Current.Version.ToString()
End Class
