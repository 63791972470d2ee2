' Holds Message objects keyed by message id on top of HelmObjectList. Any message asked for by id
' but not yet held is fetched from the database through MessageEngine and added. Lookups compare
' the id as text against each Message's Key.
#Region " Imports "

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

#End Region

Public NotInheritable Class MessageCollection
    Inherits HelmObjectList(Of Message)

#Region " Private Constants "

    Private Const ClassName As String = "MessageCollection"

#End Region

#Region " Constructors "

    Friend Sub New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    End Sub

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Position-based access, passed straight to the base list without loading anything.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As Message
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Returns the message with this id, fetching it from MessageEngine and caching it on the first
    ''' request. Returns Nothing if the fetch fails or throws, and the exception is only logged.
    ''' </summary>
    Public ReadOnly Property Entry(ByVal [MessageId] As Integer) As Message
        Get

            Dim messageItem As Message = Nothing
            Dim actionResult As Result = Nothing

            Try

                'Test if the item is in the collection.
                If (Not Contains([MessageId], messageItem)) Then

                    'The item is NOT in the collection. Add it.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Message Id {0} is not in the collection. Attempting to retrieve the Message from the database.", [MessageId]))

                    actionResult = MessageEngine.GetInstance().GetMessage([MessageId], messageItem)

                    ' The message is added only when the engine reports success and actually
                    ' returned a message, so a failed lookup leaves the collection unchanged.
                    If ((actionResult.Status = ResponseStatus.Success) AndAlso (Not messageItem Is Nothing)) Then

                        'The item was retrieved. Add it to the collection.
                        Add(messageItem)

                    End If

                End If

            Catch ex As Exception

                'An exception occurred.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Message Id {1} from the collection.", ex.Message, [MessageId]))

            End Try

            Return messageItem

        End Get
    End Property

#End Region

#Region " Friend Methods "

    ''' <summary>
    ''' Converts the id to text to match Message.Key, and sets MessageRef to the found item for the
    ''' caller.
    ''' </summary>
    Friend Overloads Function Contains(ByVal [MessageId] As Integer, _
                                       ByRef [MessageRef] As Message) As Boolean

        Return MyBase.Contains([MessageId].ToString(), [MessageRef])

    End Function

#End Region

End Class
