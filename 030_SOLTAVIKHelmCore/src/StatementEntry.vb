Option Strict On
Option Explicit On

''' <summary>
''' A read-only record of one statement line. Every value, including the amounts and the date,
''' is held as already formatted text. Nothing here parses, checks or totals them.
''' </summary>
Public Class StatementEntry
    Inherits SOLTAVIK.Base.HelmObjectBase

    Private m_date As String ' The date the statement entry was processed i.e. the date the payment was made, usage was calculated etc.
    Private m_type As String ' What type of statement entry is it i.e. Credit, Debit.
    Private m_description As String ' A description of what the statement entry is for i.e Phone Usage, Requirement etc.
    Private m_details As String ' Any Details about the statement entry i.e Connection Cost, Billing Period etc.
    Private m_creditsValue As String ' The Tax Inclusive amount for the statement entry that is associated to this account.
    Private m_debitsValue As String ' The Tax Exclusive amount for the statement entry that is associated to this account.
    Private m_balance As String ' How much is owed or paid i.e. The Balance

    ''' <summary>
    ''' Inits this Class by initiating the Date, Type, Description, Details, Amount And Balance Variables
    ''' </summary>
    ''' <param name="_date">The date the statement entry was processed i.e. the date the payment was made, usage was calculated etc.</param>
    ''' <param name="_type">What type of statement entry is it i.e. Credit, Debit.</param>
    ''' <param name="_description">A description of what the statement entry is for i.e Phone Usage, Requirement etc.</param>
    ''' <param name="_details">Any Details about the statement entry i.e Connection Cost, Billing Period etc.</param>
    ''' <param name="_creditsValue">The Tax Inclusive amount for the statement entry that is associated to this account.</param>
    ''' <param name="_debitsValue">The Tax Exclusive amount for the statement entry that is associated to this account.</param>
    ''' <param name="_balance">How much is owed or paid i.e. The Balance</param>
    Public Sub New(ByVal _date As String, ByVal _type As String, ByVal _description As String, ByVal _details As String, ByVal _creditsValue As String, ByVal _debitsValue As String, ByVal _balance As String)
        ' Values are stored as given, with no checks, so any of them may be Nothing.
        m_date = _date
        m_type = _type
        m_description = _description
        m_details = _details
        m_creditsValue = _creditsValue
        m_debitsValue = _debitsValue
        m_balance = _balance
    End Sub

    ''' <summary>
    ''' Every entry returns the same key, so the key cannot be used to tell entries apart.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return "Statement"
        End Get
    End Property

    ''' <summary>
    ''' The date the statement entry was processed i.e. the date the payment was made, usage was calculated, credits or debits were added etc.
    ''' </summary>
    Public ReadOnly Property aDate() As String
        Get
            ' The date is text, so sorting by it orders by characters, not by date.
            Return m_date
        End Get
    End Property

    ''' <summary>
    ''' What type of statement entry is it i.e. Credit, Debit.
    ''' </summary>
    Public ReadOnly Property aType() As String
        Get
            Return m_type
        End Get
    End Property

    ''' <summary>
    ''' A description of what the statement entry is for i.e Phone Usage, Requirement, Credit Awarded etc.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Return m_description
        End Get
    End Property

    ''' <summary>
    ''' Any Details about the statement entry i.e Connection Cost, Billing Period etc.
    ''' </summary>
    Public ReadOnly Property Details() As String
        Get
            Return m_details
        End Get
    End Property

    ''' <summary>
    ''' The Tax Inclusive Amount for the statement entry or the amount credited for this statement entry.
    ''' </summary>
    Public ReadOnly Property CreditsValue() As String
        Get
            Return m_creditsValue
        End Get
    End Property

    ''' <summary>
    ''' The Tax Exclusive Amount for the statement entry or the amount debited for this statement entry.
    ''' </summary>
    Public ReadOnly Property DebitsValue() As String
        Get
            Return m_debitsValue
        End Get
    End Property

    ''' <summary>
    ''' The Balance for this statement entry i.e. How much is owed or paid.
    ''' </summary>
    Public ReadOnly Property Balance() As String
        Get
            Return m_balance
        End Get
    End Property

End Class
