' Stand-in for Scripting.Dictionary (the Microsoft Scripting Runtime's COM dictionary), which can't be
' had here. The project only declares fields of this type, so it is a plain key/value dictionary.
Namespace Scripting
    Public Class Dictionary : Inherits Generic.Dictionary(Of Object, Object)
    End Class
End Namespace
