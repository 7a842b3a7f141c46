''' <summary>
''' Declares the FormProgress class, which has no members of its own.
''' </summary>
Public Class FormProgress

End Class
