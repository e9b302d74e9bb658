' Declares MyEntry and MyEditor, which subclass the MAUI Entry and Editor controls without adding
' any members.
Imports Microsoft.Maui.Controls

Namespace CustomVisualElement
Public Class MyEntry
    Inherits Entry

End Class

Public Class MyEditor
    Inherits Editor

End Class
End Namespace
