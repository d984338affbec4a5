''' <summary>
''' Defines a Yes/No enumeration where Yes is 1 and No is 0.
''' </summary>
Public Class CApp

    Public Enum YesNo
        Yes = 1
        No = 0
    End Enum

End Class
