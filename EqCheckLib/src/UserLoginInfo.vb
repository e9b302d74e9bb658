Imports System.Runtime.CompilerServices

''' <summary>
''' Shared login state. The string, integer and flag properties backed by IUserPreferences persist
''' under their own names, while IsLogin, IsRefreshed and IsPopPage live only in memory.
''' </summary>
Public Class UserLoginInfo
    ''' <summary>
    ''' Used as the leading part of the text hashed by HMAC.
    ''' </summary>
    Public Const Key As String = "YOUR_KEY_HERE"
    Public Shared UserPreferences As IUserPreferences
    Public Shared eqCheckService As IEqCheckService
    Public Shared mauiBadgerService As IMauiBadgerService

    ''' <summary>
    ''' Must run before any preference-backed property is used, or UserPreferences is Nothing. Every
    ''' call resets MqttServerPort to 8899 and IsGetLocation to False, while ServerIP is filled in
    ''' only when empty.
    ''' </summary>
    Public Shared Sub Init(userPreferencesImpl As IUserPreferences)
        UserPreferences = userPreferencesImpl

        MqttServerPort = 8899
        IsGetLocation = False

        If String.IsNullOrEmpty(ServerIP) Then
            ServerIP = "10.128.43.244"
        End If
    End Sub

    Public Shared Property IsLogin As Boolean = False
    Public Shared IsRefreshed As Boolean = False

    Public Shared Property IsPopPage As Boolean = False

    Public Shared Property ServerIP As String
        Get
            Return UserPreferences.GetString("ServerIP")
        End Get
        Set(value As String)
            UserPreferences.SetString("ServerIP", value)
        End Set
    End Property

    Public Shared Property UserID As String
        Get
            Return UserPreferences.GetString("UserID")
        End Get
        Set(value As String)
            UserPreferences.SetString("UserID", value)
        End Set
    End Property

    Public Shared Property LoginID As String
        Get
            Return UserPreferences.GetString("LoginID")
        End Get
        Set(value As String)
            UserPreferences.SetString("LoginID", value)
        End Set
    End Property

    Public Shared Property MqttServerPort As Integer
        Get
            ' Parse throws if the stored value is missing or not numeric. Init writes a value
            ' first.
            Return Integer.Parse(UserPreferences.GetString("MqttServerPort"))
        End Get
        Set(value As Integer)
            UserPreferences.SetString("MqttServerPort", CStr(value))
        End Set
    End Property

    Public Shared Property IsGetLocation As Boolean
        Get
            ' CStr writes "True" or "False", which Boolean.Parse reads back.
            Return Boolean.Parse(UserPreferences.GetString("IsGetLocation"))
        End Get
        Set(value As Boolean)
            UserPreferences.SetString("IsGetLocation", CStr(value))
        End Set
    End Property

    ''' <summary>
    ''' Recomputed on every read from the current LoginID, UserID and device ID, so it changes after
    ''' login or Exit.
    ''' </summary>
    Public Shared ReadOnly Property HMAC As String
        Get
            Return CommonClass.GetMd5(Key & LoginID & UserID & UserDeviceInfo.ID)
        End Get
    End Property

    Public Shared Property UserName As String
        Get
            Return UserPreferences.GetString("UserName")
        End Get
        Set(value As String)
            UserPreferences.SetString("UserName", value)
        End Set
    End Property

    Public Shared Property UserPwd As String
        Get
            Return UserPreferences.GetString("UserPwd")
        End Get
        Set(value As String)
            UserPreferences.SetString("UserPwd", value)
        End Set
    End Property


    ''' <summary>
    ''' Clears the name, password and LoginID and the login flag, but leaves UserID and ServerIP
    ''' stored.
    ''' </summary>
    Public Shared Sub [Exit]()
        UserName = String.Empty
        UserPwd = String.Empty
        LoginID = String.Empty
        IsLogin = False
    End Sub
End Class
