Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Stores the caller's connection string in the application-scoped setting conexion.
        ''' </summary>
        Public WriteOnly Property ChangeConnectionString() As String
            Set(ByVal value As String)
                Me("conexion") = value
            End Set
        End Property

    End Class

End Namespace
