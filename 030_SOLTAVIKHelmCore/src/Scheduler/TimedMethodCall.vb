' Holds one scheduled call: which method to run on which entity, with what credentials and
' parameters, and the timing rules that decide when it runs next. Start, end and last-run times
' are kept as tick counts, and a last-run value of 0 means the call has not run yet. NextRunDate
' returns the start date until a run is recorded, then asks the shared GetNextInterval to step
' forward from the start in whole intervals past the last run. Parameters live in one collection
' and are split by a name prefix into ordinary parameters and parameter properties.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Base

Namespace Scheduler
''' <summary>
''' Defines the SOLTAVIK.Helm.Core.Scheduler.TimedMethodCall class.
''' </summary>
''' <remarks>This class is responsible for defining a method that is to be executed every so often in
''' the SOLTAVIK.Helm.Core.dll DLL.</remarks>
Friend NotInheritable Class TimedMethodCall

#Region " Member Variables "
	Private Const ClassName As String = "TimedMethodCall"

	Private _identity As Integer
	Private _credentials As String
	Private _methodName As String
	Private _entity As Object
	''' <summary>
	''' Tick counts; StartDate reads _startDateTime as UTC, and 0 in _lastExecuted stands for never
	''' executed throughout the class.
	''' </summary>
	Private _startDateTime As Long
	Private _endDateTime As Long
	Private _interval As Integer
	Private _intervalType As ScheduledTaskIntervalEnum
	Private _lastExecuted As Long
	''' <summary>
	''' Mixed collection: entries whose names start with "#%PARAM%#" are exposed through
	''' ParameterProperties with the prefix removed, all others through Parameters; it stays Nothing
	''' until SetParameters or AddParameter supplies one.
	''' </summary>
	Private _parameters As ParameterPropertyCollection = Nothing
	Private _isExecuting As Boolean = False
	Private _executeNow As Boolean = False
	Private _isEnabled As Boolean = False
	Private _iterations As Integer
	Private _iterationCount As Integer
	Private _isAborted As Boolean = False
#End Region

#Region " Constructors "
	Friend Sub New(ByVal Identity As Integer, ByVal Credentials As String, ByVal Name As String, ByVal Entity As Object, ByVal StartDateTime As Long, ByVal EndDateTime As Long, ByVal Interval As Integer, ByVal IntervalType As ScheduledTaskIntervalEnum, ByVal LastExecuted As Long, ByVal ExecuteNow As Boolean, ByVal Iterations As Integer, ByVal IterationCount As Integer)

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    _identity = Identity
    _credentials = Credentials
    _methodName = Name
    _entity = Entity
    _startDateTime = StartDateTime
    _endDateTime = EndDateTime
    _interval = Interval
    _intervalType = IntervalType
    _lastExecuted = LastExecuted
    _executeNow = ExecuteNow
    _iterations = Iterations
    _iterationCount = IterationCount

    ' Every new instance starts enabled and not aborted, whatever state the caller held.
    _isEnabled = True
    _isAborted = False

	End Sub
#End Region

#Region " Properties "
	Friend ReadOnly Property Id() As Integer
		Get
			Return _identity
		End Get
	End Property
  Friend ReadOnly Property Credentials() As String()
    Get
      ' The stored string packs several values separated by the character with code 172; each read
      ' splits it afresh, so a value set through SetCredentials shows up on the next read.
      Return _credentials.Split(ChrW(172))
    End Get
  End Property
	Friend Property Name() As String
		Get
			Return _methodName
		End Get
		Set(ByVal Value As String)
			_methodName = Value
		End Set
	End Property
	Friend ReadOnly Property Entity() As Object
		Get
			Return _entity
		End Get
	End Property
	Friend Property StartDate() As Date
		Get
			Return New DateTime(_startDateTime, DateTimeKind.Utc)
		End Get
		Set(ByVal Value As Date)

			' Only a real change resets the schedule; assigning the same date leaves the last-run
			' ticks intact.
			If Not _startDateTime = Value.Ticks Then

				_startDateTime = Value.Ticks
				' Clearing the last run makes NextRunDate fall back to the new start date instead
				' of stepping from the old one.
				_lastExecuted = 0

			End If

		End Set
	End Property
	Friend Property EndDate() As Date
		Get
			Return New DateTime(_endDateTime)
		End Get
		Set(ByVal Value As Date)

			If Not _endDateTime = Value.Ticks Then

				_endDateTime = Value.Ticks

			End If

		End Set
	End Property
	Friend ReadOnly Property NextInterval() As Long
		Get
			Return GetNextInterval(_startDateTime, _lastExecuted, _interval, _intervalType)
		End Get
	End Property
	Friend ReadOnly Property NextRunDate() As DateTime
		Get

			' With no recorded run, GetNextInterval would measure from tick 0, so the start date
			' is returned directly.
			If _lastExecuted = 0 Then

				Return StartDate

			Else

				Return New DateTime(NextInterval)

			End If

		End Get
	End Property
	Friend Property LastExecuted() As Nullable(Of Date)
		Get

			Dim result As Nullable(Of DateTime) = Nothing

			If Not _lastExecuted = 0 Then

				result = New DateTime(_lastExecuted)

			End If

			Return result

		End Get
		Set(value As Nullable(Of Date))
			If value.HasValue Then
				_lastExecuted = value.Value.Ticks
			Else
				_lastExecuted = 0
			End If
		End Set
	End Property
	Friend ReadOnly Property Parameters() As ParameterPropertyCollection
		Get

			Dim Items As New ParameterPropertyCollection()

			If Not _parameters Is Nothing Then

				Dim Item As ParameterProperty
				For Each Item In _parameters

					If Not Item.Name.StartsWith("#%PARAM%#") Then

						Items.Add(Item)

					End If

				Next

				' If any prefixed entries exist, one placeholder item named "Parameters" with a
				' Nothing value is appended after the ordinary entries; the prefixed entries
				' themselves are reachable only through ParameterProperties.
				If ParameterProperties.Count <> 0 Then

					Items.Add(New ParameterProperty("Parameters", Nothing))

				End If

			End If

			Return Items

		End Get
	End Property
	Friend ReadOnly Property ParameterProperties() As ParameterPropertyCollection
		Get

			Dim Items As New ParameterPropertyCollection()

			If Not _parameters Is Nothing Then

				Dim Item As ParameterProperty
				For Each Item In _parameters

					If Item.Name.StartsWith("#%PARAM%#") Then

						' New items are built with the prefix stripped, so "#%PARAM%#Port" becomes
						' "Port", while the stored collection keeps the prefixed names.
						Items.Add(New ParameterProperty(Item.Name.Substring("#%PARAM%#".Length), Item.Value))

					End If

				Next

			End If

			Return Items

		End Get
	End Property
	Friend Property IsExecuting() As Boolean
		Get
			Return _isExecuting
		End Get
		Set(ByVal Value As Boolean)
			_isExecuting = Value
		End Set
	End Property
	Friend Property IsExecuteNow() As Boolean
		Get
			Return _executeNow
		End Get
		Set(ByVal Value As Boolean)
			_executeNow = Value
		End Set
	End Property
	Friend Property IsEnabled() As Boolean
		Get
			Return _isEnabled
		End Get
		Set(ByVal Value As Boolean)
			_isEnabled = Value
		End Set
	End Property
	Friend Property IsAborted() As Boolean
		Get
			Return _isAborted
		End Get
		Set(ByVal value As Boolean)
			_isAborted = value
		End Set
	End Property
	Friend Property Interval() As Integer
		Get
			Return _interval
		End Get
		Set(ByVal Value As Integer)
			_interval = Value
		End Set
	End Property
	Friend Property IntervalType() As ScheduledTaskIntervalEnum
		Get
			Return _intervalType
		End Get
		Set(ByVal Value As ScheduledTaskIntervalEnum)
			_intervalType = Value
		End Set
	End Property
	Friend Property Iterations() As Integer
		Get
			Return _iterations
		End Get
		Set(ByVal Value As Integer)
			_iterations = Value
		End Set
	End Property
	Friend Property IterationCount() As Integer
		Get
			Return _iterationCount
		End Get
		Set(ByVal Value As Integer)
			_iterationCount = Value
		End Set
	End Property
#End Region

#Region " Methods "
  Friend Sub SetParameters(ByVal Parameters As ParameterPropertyCollection)
    _parameters = Parameters
  End Sub
  Friend Sub SetCredentials(ByVal Credentials As String)
    _credentials = Credentials
  End Sub

	''' <summary>
	''' Returns the ticks of the first boundary of the form Start plus k times Interval units that
	''' lies after LastRun, where k is one more than the whole number of intervals elapsed. An
	''' IntervalType not handled below yields 0, and Interval must be non-zero because the elapsed
	''' span is divided by it.
	''' </summary>
	Friend Shared Function GetNextInterval(ByVal Start As Long, ByVal LastRun As Long, ByVal Interval As Integer, ByVal IntervalType As ScheduledTaskIntervalEnum) As Long

		Dim NextInterval As Long = 0

		Dim Repeats As Decimal = Nothing

		Dim StartDate As New DateTime(Start, DateTimeKind.Utc)
		Dim LastRunDate As New DateTime(LastRun, DateTimeKind.Utc)
		Dim Value As Date

		Select Case IntervalType

			Case ScheduledTaskIntervalEnum.Minutes

				Repeats = (LastRunDate.Subtract(StartDate).TotalMinutes / Interval)
				' Subtracting the fractional part drops it, rounding toward zero. For example,
				' start 10:00, last run 10:25 and Interval 10 give 25 / 10 = 2.5, which becomes 2,
				' so the next run is 10:00 plus 3 × 10 minutes, which is 10:30.
				Repeats = (Repeats - (Repeats Mod 1))
				Value = StartDate.AddMinutes((Repeats + 1) * Interval)
				NextInterval = Value.Ticks

			Case ScheduledTaskIntervalEnum.Hours

				Repeats = (LastRunDate.Subtract(StartDate).TotalHours / Interval)
				Repeats = (Repeats - (Repeats Mod 1))
				Value = StartDate.AddHours((Repeats + 1) * Interval)
				NextInterval = Value.Ticks

			Case ScheduledTaskIntervalEnum.Days

				Repeats = (LastRunDate.Subtract(StartDate).TotalDays / Interval)
				Repeats = (Repeats - (Repeats Mod 1))
				Value = StartDate.AddDays((Repeats + 1) * Interval)
				NextInterval = Value.Ticks

			Case ScheduledTaskIntervalEnum.Weeks

				' Weeks are handled as spans of Interval × 7 days, so a 2-week interval steps in
				' 14-day blocks from the start.
				Repeats = (LastRunDate.Subtract(StartDate).TotalDays / (Interval * 7))
				Repeats = (Repeats - (Repeats Mod 1))
				Value = StartDate.AddDays((Repeats + 1) * (Interval * 7))
				NextInterval = Value.Ticks

			Case ScheduledTaskIntervalEnum.Months

				' Counts calendar months from year and month only and ignores the day. A start of
				' 15 January, a last run of 20 April and Interval 2 give 3 / 2 = 1.5, truncated to
				' 1, so the next run is 15 January plus 4 months, which is 15 May.
				Repeats = (((LastRunDate.Year - StartDate.Year) * 12 + LastRunDate.Month - StartDate.Month) / Interval)
				Repeats = (Repeats - (Repeats Mod 1))
				Value = StartDate.AddMonths((Repeats + 1) * Interval)
				NextInterval = Value.Ticks

		End Select

		Return NextInterval

	End Function
	Friend Sub AddParameter(ByVal Name As String, ByVal Value As String)

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddParameter", String.Format("Adding Parameter {0}.", Name))

		' The collection is created lazily on the first added parameter; names are stored as
		' given, so callers add the prefix themselves for parameter properties.
		If _parameters Is Nothing Then

			_parameters = New ParameterPropertyCollection()

		End If

		_parameters.Add(Name, Value)

	End Sub
#End Region

End Class
End Namespace
