''' <summary>
''' Hook that applies a badge notification count described by a MauiBadgerEntity; Module1 holds a
''' shared instance.
''' </summary>
Public Interface IMauiBadgerService
    Sub PlatformSetNotificationCount(entity As MauiBadgerEntity)
End Interface
