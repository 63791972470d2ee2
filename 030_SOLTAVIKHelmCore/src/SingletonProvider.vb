''' <summary>
''' Provides the access to a single instance of the generic type <typeparamref name="T" />.
''' </summary>
''' <typeparam name="T">The type to be initialized.</typeparam>
Public Class SingletonProvider(Of T As {New})
    ''' <summary>
    ''' The private constructor means the type is never created itself; only the shared Instance
    ''' is used.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Gets the instance.
    ''' </summary>
    ''' <value>The instance.</value>
    Public Shared ReadOnly Property Instance() As T
        Get
            Return SingletonCreator(Of T).instance
        End Get
    End Property

    ''' <summary>
    ''' The instance sits in a nested class, so the runtime's type initializer creates it once
    ''' for each T.
    ''' </summary>
    Private Class SingletonCreator(Of S As {New})
        Friend Shared ReadOnly instance As S = New S()
    End Class
End Class
