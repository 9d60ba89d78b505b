''' <summary>
''' Declares a class whose only member is an empty constructor, holding no state.
''' </summary>
Public Class dtxProfilesClass

    Public Sub New()

    End Sub

End Class
