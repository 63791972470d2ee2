Option Explicit On
Option Strict On

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Base

''' <summary>
''' Represents a collection of Account Property objects.
''' </summary>
Public NotInheritable Class AccountPropertyCollection : Inherits HelmObjectList(Of AccountProperty)
   ' The members defined below are used to store object properties.
   Private Const ClassName As String = "AccountPropertyCollection"

#Region "Public Constructors"

   ''' <summary>
   ''' A default constructor.
   ''' </summary>
   Public Sub New()
      MyBase.New()
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
   End Sub

#End Region
#Region "Public Properties"

   ''' <summary>
   ''' Gets an Account Property at the specified zero-based index.
   ''' </summary>
   Public Shadows ReadOnly Property Item(ByVal Index As Integer) As AccountProperty
      Get
         Return MyBase.Item(Index)
      End Get
   End Property

#End Region
#Region "Friend Properties"

   ''' <summary>
   ''' Gets an Account Property by name.
   ''' </summary>
   Friend Shadows ReadOnly Property Entry(ByVal PropertyName As String, ByVal AccountId As Integer) As AccountProperty
      Get
         Dim AccountProperty As AccountProperty = Nothing
         Dim result As Result = Nothing

         Try
            ' Check if the Account Property is not in the list.
            If Not Contains(PropertyName, AccountId, AccountProperty) Then
               ' Send a request to the database engine to retrieve the account property.
               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Account Property (Name {0}, Account Id: {1} is not in the collection. Attempting to retrieve the Account Property from the database.", PropertyName, AccountId))
               ' On a cache miss the property is loaded from the database and added to the list,
               ' so later lookups for the same name and account do not query again.
               result = AccountPropertyEngine.GetInstance().GetAccountProperty(PropertyName, AccountId, AccountProperty)

               ' Make sure our call to the database returned results before adding to the collection.
               If result.Status = ResponseStatus.Success AndAlso AccountProperty IsNot Nothing Then
                  Add(AccountProperty)
               End If
            End If
         Catch ex As Exception
            ' The exception is only logged. The caller receives Nothing unless the lookup had
            ' already assigned an object.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Account Property from the collection.", ex.Message))
         End Try

         ' Return the account property object.
         Return AccountProperty
      End Get
   End Property

   ''' <summary>
   ''' Checks if the collection contains an account property list item with the specified name and accountId.
   ''' </summary>
   Friend Overloads Function Contains(ByVal AccountPropertyName As String, ByVal AccountId As Integer, ByRef AccountPropertyRef As AccountProperty) As Boolean
      ' This key must match AccountProperty.Key, name then "|" then account id, or entries will
      ' never be found.
      Return MyBase.Contains(String.Concat(AccountPropertyName, "|", AccountId), AccountPropertyRef)
   End Function

#End Region
End Class
