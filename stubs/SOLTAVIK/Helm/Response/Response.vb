' Stand-in for Helm's response assembly (SOLTAVIK.Helm.Response): the outcome of an operation (status,
' message code, translation keys, advanced errors) with the results of its sub-operations as children.
Imports System.Collections
Imports System.Collections.Generic

Namespace SOLTAVIK.Helm.Response

    ''' <summary>
    ''' The outcome of an operation. Children are the results of its sub-operations; NextChild walks the
    ''' direct children one by one until it returns Nothing, ResetPointer starts the walk again.
    ''' </summary>
    Public Class Response

        Private _status As ResponseStatus = ResponseStatus.Success
        Private _statusCode As Integer
        Private _translationFile As String = String.Empty
        Private _translationCategory As String = String.Empty
        Private _translationVariables As String = String.Empty
        Private _advancedErrors As String = String.Empty
        Private _exception As Exception
        Private _key As String = String.Empty
        Private ReadOnly _children As New List(Of Result)
        Private _pointer As Integer

        ''' <summary>This operation's own outcome.</summary>
        Public Property Status() As ResponseStatus
            Get
                Return _status
            End Get
            Set(ByVal value As ResponseStatus)
                _status = value
            End Set
        End Property

        ''' <summary>Success when this operation and every sub-operation at any depth succeeded; else the
        ''' first outcome that is not Success, this operation's own first, then its children in order.</summary>
        Public ReadOnly Property AllStatus() As ResponseStatus
            Get
                If _status <> ResponseStatus.Success Then Return _status
                For Each child As Result In _children
                    Dim childStatus As ResponseStatus = child.AllStatus
                    If childStatus <> ResponseStatus.Success Then Return childStatus
                Next
                Return ResponseStatus.Success
            End Get
        End Property

        ''' <summary>The code of the message (its number in the translation category).</summary>
        Public Property StatusCode() As Integer
            Get
                Return _statusCode
            End Get
            Set(ByVal value As Integer)
                _statusCode = value
            End Set
        End Property

        ''' <summary>The same code as StatusCode.</summary>
        Public ReadOnly Property ErrorCode() As Integer
            Get
                Return _statusCode
            End Get
        End Property

        Public Property TranslationFile() As String
            Get
                Return _translationFile
            End Get
            Friend Set(ByVal value As String)
                _translationFile = If(value, String.Empty)
            End Set
        End Property

        Public Property TranslationCategory() As String
            Get
                Return _translationCategory
            End Get
            Friend Set(ByVal value As String)
                _translationCategory = If(value, String.Empty)
            End Set
        End Property

        ''' <summary>name=value pairs that fill the message.</summary>
        Public Property TranslationVariables() As String
            Get
                Return _translationVariables
            End Get
            Friend Set(ByVal value As String)
                _translationVariables = If(value, String.Empty)
            End Set
        End Property

        ''' <summary>The message, translated through the language engine.</summary>
        Public ReadOnly Property StatusDescription() As String
            Get
                Return Global.SOLTAVIK.Base.TranslationEngine.GetInstance().Translation.Translate(_translationFile, _translationCategory, _statusCode, _translationVariables)
            End Get
        End Property

        ''' <summary>Details for an administrator (stack traces, parameters).</summary>
        Public Property AdvancedErrors() As String
            Get
                Return _advancedErrors
            End Get
            Set(ByVal value As String)
                _advancedErrors = If(value, String.Empty)
            End Set
        End Property

        Public Property ResponseException() As Exception
            Get
                Return _exception
            End Get
            Set(ByVal value As Exception)
                _exception = value
            End Set
        End Property

        ''' <summary>Names the task or object the result belongs to.</summary>
        Public Property Key() As String
            Get
                Return _key
            End Get
            Friend Set(ByVal value As String)
                _key = If(value, String.Empty)
            End Set
        End Property

        ''' <summary>Sets the outcome and its message: code, translation file, category and variables.</summary>
        Public Sub SetResponse(ByVal Status As ResponseStatus, Optional ByVal Code As Integer = 0, Optional ByVal TranslationFile As String = "", Optional ByVal TranslationCategory As String = "", Optional ByVal TranslationVariables As String = "")
            Me.Status = Status
            Me.StatusCode = Code
            Me.TranslationFile = TranslationFile
            Me.TranslationCategory = TranslationCategory
            Me.TranslationVariables = TranslationVariables
        End Sub

        Friend ReadOnly Property Children() As List(Of Result)
            Get
                Return _children
            End Get
        End Property

        ''' <summary>Adds a sub-operation's result; Nothing is ignored.</summary>
        Public Sub AppendChild(ByVal Child As Result)
            If Child IsNot Nothing Then _children.Add(Child)
        End Sub

        ''' <summary>Adds every result of the list; False when the list holds something that is no result.</summary>
        Public Function AppendChildren(ByVal Children As IEnumerable) As Boolean
            If Children Is Nothing Then Return False
            Dim items As New List(Of Result)
            For Each item As Object In Children
                Dim child As Result = TryCast(item, Result)
                If child Is Nothing Then Return False
                items.Add(child)
            Next
            _children.AddRange(items)
            Return True
        End Function

        ''' <summary>Takes a child out; the walk goes on with the child that followed it.</summary>
        Public Sub RemoveChild(ByVal Child As Result)
            Dim index As Integer = _children.IndexOf(Child)
            If index < 0 Then Return
            _children.RemoveAt(index)
            If index < _pointer Then _pointer -= 1
        End Sub

        ''' <summary>The next direct child, or Nothing after the last.</summary>
        Public Function NextChild() As Result
            If _pointer >= _children.Count Then Return Nothing
            _pointer += 1
            Return _children(_pointer - 1)
        End Function

        ''' <summary>Starts the walk over the children again.</summary>
        Public Sub ResetPointer()
            _pointer = 0
        End Sub

        ''' <summary>Starts the walk again here and in every child at any depth.</summary>
        Public Sub ResetPointers()
            _pointer = 0
            For Each child As Result In _children
                child.ResetPointers()
            Next
        End Sub

    End Class

End Namespace
