' Holds one shared field, _mauiBadgerService, reachable project-wide once assigned; nothing in
' this module assigns it.
Imports EqCheckLib.Services
Imports EqCheckLib.BLL
Imports Newtonsoft.Json
Imports System.Threading.Thread
Imports MQTTnet
Imports MQTTnet.Client
Imports System.Security.Cryptography
Imports System.Runtime.CompilerServices
Imports EqCheckLib.BLL.Option
Imports System.Web

Module Module1
    Public _mauiBadgerService As IMauiBadgerService

End Module
