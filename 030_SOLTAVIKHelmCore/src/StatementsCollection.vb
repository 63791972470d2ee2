Option Strict On
Option Explicit On

''' <summary>
''' Holds the statement entries for one account plus four free-text totals. Callers set the
''' totals, and nothing here works them out from the entries, so the totals can disagree with
''' the list.
''' </summary>
Public Class StatementsCollection
    Inherits SOLTAVIK.Base.HelmObjectBase
    Implements ICollection(Of StatementEntry)

    ' Used to store the Statement Entries
    Private _list As New List(Of StatementEntry)
    Private _account As Account = Nothing
    Private _accountId As Integer

    Private m_statementsTotal As String = Nothing ' The overall value of the statement. (i.e the sum of all credits and debits)
    Private m_statementsTotalLabel As String = Nothing ' What the statements combined total is i.e. Total statement amount should be.
    Private m_totalBalance As String = Nothing ' What currenly is owed or paid to the account from all statements (i.e Prepaid Credit, unpaid statements etc.)
    Private m_totalBalanceLabel As String = Nothing ' What start date the statements occur from i.e Leasing started from Calculation : 22/02/2007

    ''' <summary>
    ''' Sets the Account ID in which the Statement Entries will occur to
    ''' </summary>
    ''' <param name="AccountId">The ID of the Account in which the Statement Entries will occur in</param>
    Public Sub New(ByVal AccountId As Integer)
        _accountId = AccountId
    End Sub

    Public ReadOnly Property ParentAccount() As Account
        Get
            ' The account is fetched on first use, and again if the cached one has a different
            ' id. Otherwise the cached instance is returned without reloading.
            If _account Is Nothing OrElse _account.AccountId <> _accountId Then
                SOLTAVIK.Helm.Core.AccountEngine.GetInstance.GetAccount(_accountId, _account)
            End If
            Return _account
        End Get
    End Property

    Public Overrides ReadOnly Property Key() As String
        Get
            ' The key is the same for every instance, so it does not identify the account.
            Return "StatementsCollection"
        End Get
    End Property

    ''' <summary>
    ''' The overall value of the statement. (i.e the sum of all credits and debits)
    ''' </summary>
    Public Property StatementsTotal() As String
        Get
            Return m_statementsTotal
        End Get
        Set(ByVal value As String)
            m_statementsTotal = value
        End Set
    End Property

    ''' <summary>
    ''' What the statements combined total is i.e. Total statement amount should be.
    ''' </summary>
    Public Property StatementsTotalLabel() As String
        Get
            Return m_statementsTotalLabel
        End Get
        Set(ByVal value As String)
            m_statementsTotalLabel = value
        End Set
    End Property

    ''' <summary>
    ''' What currenly is owed or paid to the account from all statements (i.e Prepaid Credit, unpaid statements etc.)
    ''' </summary>
    Public Property TotalBalance() As String
        Get
            Return m_totalBalance
        End Get
        Set(ByVal value As String)
            m_totalBalance = value
        End Set
    End Property

    ''' <summary>
    ''' What start date the statements occur from i.e Leasing started from Calculation : 22/02/2007
    ''' </summary>
    Public Property TotalBalanceLabel() As String
        Get
            Return m_totalBalanceLabel
        End Get
        Set(ByVal value As String)
            m_totalBalanceLabel = value
        End Set
    End Property

    ''' <summary>
    ''' Returns or sets the statement entry at the specified index
    ''' </summary>
    ''' <param name="index">The index of the entry</param>
    Default Public Property Item(ByVal index As Integer) As StatementEntry
        Get
            ' An index outside 0 to Count - 1 raises ArgumentOutOfRangeException from the
            ' list.
            Return _list(index)
        End Get
        Set(ByVal value As StatementEntry)
            ' The setter replaces the entry with no checks, so Nothing can be stored.
            _list(index) = value
        End Set
    End Property

    ''' <summary>
    ''' List all of the statement entries.
    ''' </summary>
    Public ReadOnly Property Items() As System.Collections.IList
        Get
            ' This is the live list, not a copy, so changes made through it change this
            ' collection. Adding an object that is not a StatementEntry through this IList
            ' raises ArgumentException.
            Return _list
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of StatementEntry) Implements IEnumerable(Of StatementEntry).GetEnumerator
        Return _list.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return _list.GetEnumerator
    End Function

    ''' <summary>
    ''' Returns how many Entries are in the Statement
    ''' </summary>
    Public ReadOnly Property Count() As Integer Implements System.Collections.Generic.ICollection(Of StatementEntry).Count
        Get
            Return _list.Count
        End Get
    End Property

    ''' <summary>
    ''' If true the statement cannot be modified.
    ''' </summary>
    Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.Generic.ICollection(Of StatementEntry).IsReadOnly
        Get
            ' Always False, so Add, Remove and Clear are never blocked.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Add Statement Entries to this Statement
    ''' </summary>
    ''' <param name="item"></param>
    Public Sub Add(ByVal item As StatementEntry) Implements System.Collections.Generic.ICollection(Of StatementEntry).Add
        ' Duplicates and Nothing are accepted, and entries keep the order in which they were
        ' added.
        _list.Add(item)
    End Sub

    ''' <summary>
    ''' Remove all Statement Entries
    ''' </summary>
    Public Sub Clear() Implements System.Collections.Generic.ICollection(Of StatementEntry).Clear
        _list.Clear()
    End Sub

    ''' <summary>
    ''' Is a particular Statment Entry contained in the Statement
    ''' </summary>
    ''' <param name="item"></param>
    Public Function Contains(ByVal item As StatementEntry) As Boolean Implements System.Collections.Generic.ICollection(Of StatementEntry).Contains
        Return _list.Contains(item)
    End Function

    ''' <summary>
    ''' Copy the Statement Entries to an array, starting at the specified index
    ''' </summary>
    ''' <param name="array"></param>
    ''' <param name="arrayIndex"></param>
    Public Sub CopyTo(ByVal array() As StatementEntry, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of StatementEntry).CopyTo
        _list.CopyTo(array, arrayIndex)
    End Sub

    ''' <summary>
    ''' Delete a statment from the statments collection
    ''' </summary>
    ''' <param name="item"></param>
    Public Function Remove(ByVal item As StatementEntry) As Boolean Implements System.Collections.Generic.ICollection(Of StatementEntry).Remove
        ' Only the first matching entry is removed. Returns False when none matches.
        Return _list.Remove(item)
    End Function

    ''' <summary>
    ''' Send a notificaiton to the Accounts Parent Account
    ''' </summary>
    Public Function SendNotification() As SOLTAVIK.Helm.Response.Result
        ' This initial result is replaced by the one QueueNotification returns.
        Dim result As New SOLTAVIK.Helm.Response.Result

        ' This is the account the entries belong to. The notification is queued for its
        ' Parent, and the account itself is passed in both of the following positions.
        Dim account As Account = Me.ParentAccount
        Dim alertCollection As New AlertCollection
        Dim accountMessageCollection As New AccountMessageCollection

        ' The enabled flag of the "BillStatements" action is passed through, with this
        ' collection as the notification's data. The two new collections are sent and saved
        ' below.
        result = SOLTAVIK.Helm.Core.ActionNotificationTemplate.QueueNotification(account.Parent.ActionNotifications.GetAction("BillStatements").GetEnabled(), Me, account.Parent, account, account, alertCollection, accountMessageCollection)

        ' Alerts are sent and messages saved only when queuing succeeded, and each outcome is
        ' attached to the result as a child.
        If result.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
            result.AppendChild(alertCollection.Send())
            result.AppendChild(accountMessageCollection.Save())
        End If

        Return result
    End Function
End Class
