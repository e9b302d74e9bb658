''' <summary>
''' Defines an empty public class with no members or behavior.
''' </summary>
Public Class SysPara

End Class
