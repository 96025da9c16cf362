' Gives the partial application class an explicit constructor that does nothing.
Namespace My
    Partial Friend Class MyApplication

        Public Sub New()
        End Sub

    End Class
End Namespace
