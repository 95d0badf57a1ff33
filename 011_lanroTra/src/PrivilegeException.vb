''' <summary>
''' Exception type that can carry an optional message, passed to the base Exception constructor; it
''' adds no members of its own.
''' </summary>
Public Class PrivilegeException
    Inherits Exception

    Public Sub New()

    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
