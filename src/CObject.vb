''' <summary>
''' Base object with a settable Index that starts at -1, a free Tag value, and ToText, which returns
''' an empty string unless a derived class overrides it.
''' </summary>
Public Class CObject

    Friend Sub New()

    End Sub

    Private mvarIndex As Integer = -1
    Public Property Index As Integer
        Get
            Return mvarIndex
        End Get
        Set(value As Integer)
            mvarIndex = value
        End Set
    End Property

    Private mvarTag As Object
    Public Property Tag As Object
        Get
            Return mvarTag
        End Get
        Set(value As Object)
            mvarTag = value
        End Set
    End Property

    Public Overridable Function ToText() As String
        Return ""
    End Function

End Class
