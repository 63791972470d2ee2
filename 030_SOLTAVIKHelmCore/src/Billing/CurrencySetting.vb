Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Namespace Billing
	''' <summary>
	'''   Provides billing related currency settings.
	''' </summary>
	Public NotInheritable Class CurrencySetting
#Region "Declarations"
		''' <summary>
		''' Each backing field below stays Nothing until its getter finds a stored setting, then
		''' holds it for the life of the instance; the Set methods do not replace it.
		''' </summary>
		Private Const ClassName As String = "CurrencySetting"
		Private _accountId As Integer
		Private _decimalPlaces As BillingSetting = Nothing
		Private _symbol As BillingSetting = Nothing
		Private _symbolPosition As BillingSetting = Nothing
		''' <summary>
		''' Created on first use by ParentAccountBilling, so constructing this class does no data
		''' access.
		''' </summary>
		Private _accountBilling As AccountBilling
#End Region

		''' <summary>
		'''   Initializes a new instance of the <see cref="CurrencySetting" /> class.
		''' </summary>
		''' <param name="AccountId">The Account ID of the Account object.</param>
		Public Sub New(ByVal AccountId As Integer)
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor",
											   "Creating a new object instance.")
			_accountId = AccountId
		End Sub

		''' <summary>
		''' Gets a reference to the parent <see cref="AccountBilling" /> object.
		''' </summary>
		''' <value>The parent <see cref="AccountBilling" /> object.</value>
		Friend ReadOnly Property ParentAccountBilling() As AccountBilling
			Get
				If _accountBilling Is Nothing Then
					_accountBilling = New AccountBilling(_accountId)
				End If

				Return _accountBilling
			End Get
		End Property


		''' <summary>
		''' The number of decimal places to display when representing numeric currency figures.
		''' </summary>
		''' <value>The number of decimal places to display when representing numeric currency figures.</value>
		Public ReadOnly Property DecimalPlaces() As Byte
			Get
				If _decimalPlaces Is Nothing Then
					' When no setting is stored, the field stays Nothing, so the next read queries
					' again and the getter falls through to the Byte default of 0.
					_decimalPlaces = ParentAccountBilling.GetSetting("CurrencyDecimalPlaces", DataTypeEnum.typeString)
					If _decimalPlaces IsNot Nothing Then
						' The stored text must be an integer from 0 to 255; anything else makes
						' Byte.Parse throw.
						Return Byte.Parse(_decimalPlaces.Value)
					End If
				Else
					Return Byte.Parse(_decimalPlaces.Value)
				End If
			End Get
		End Property

		''' <summary>
		''' The currency symbol to be displayed when representing numeric currency figures.
		''' </summary>
		''' <value>The currency symbol to be displayed when representing numeric currency figures.</value>
		Public ReadOnly Property Symbol() As String
			Get
				Dim currencySymbol As String = String.Empty

				' With no stored symbol the result is an empty string, never Nothing.
				If _symbol Is Nothing Then
					_symbol = ParentAccountBilling.GetSetting("CurrencySymbol", DataTypeEnum.typeString)
					If _symbol IsNot Nothing Then
						currencySymbol = _symbol.Value
					End If
				Else
					currencySymbol = _symbol.Value
				End If
				Return currencySymbol

			End Get
		End Property

		''' <summary>
		''' The currency symbol position when representing numeric currency figures.
		''' </summary>
		''' <value>The currency symbol to be displayed when representing numeric currency figures.</value>
		Public ReadOnly Property SymbolPosition() As CurrencySymbolPositionEnum
			Get
				If _symbolPosition Is Nothing Then
					' When no setting is stored, the getter falls through to the enum's zero
					' value.
					_symbolPosition = ParentAccountBilling.GetSetting("CurrencySymbolPosition", DataTypeEnum.typeString)
					If _symbolPosition IsNot Nothing Then
						' CByte rounds numeric text and throws on non-numeric text, and the enum
						' cast accepts any byte whether or not it names a member.
						Return CType(CByte(_symbolPosition.Value), CurrencySymbolPositionEnum)
					End If
				Else
					Return CType(CByte(_symbolPosition.Value), CurrencySymbolPositionEnum)
				End If
			End Get
		End Property

		''' <summary>Sets the number of Decimal Places to be used for the account.</summary>
		''' <param name="value">The number of Decimal Places to be used for the account.</param>
		''' <returns>An instance of the <see cref="Result" /> class.</returns>
		Public Function SetDecimalPlaces(ByVal value As Byte) As Result
			Dim settingResult As Result = Nothing
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetDecimalPlaces",
			 String.Format("Attempting to set the number of Decimal Places for Account Id {0}.", _accountId))

			'If the Decimal Places number has not changed then don't bother saving it
			If DecimalPlaces = value Then
				' This branch also runs when nothing is stored and value is 0, because
				' DecimalPlaces then returns 0, so nothing is written.
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetDecimalPlaces",
				 String.Format("No data has changed for Decimal Places for Account Id {0}. A save is not required.",
							   _accountId))

				'return a successful status
				settingResult = New Result()
				' All three setters return this same success code and identifier, differing only
				' in the settingname argument.
				settingResult.SetResponse(ResponseStatus.responseSuccess, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4",
								   "BillingSettingSuccess", String.Format("settingname={0}", "CurrencyDecimalPlaces"))
			Else
				' Saved through SetInteger but read back as text through Byte.Parse.
				settingResult = ParentAccountBilling.SetInteger("CurrencyDecimalPlaces", value)
				If settingResult.Status() = ResponseStatus.responseSuccess Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetDecimalPlaces",
					 String.Format("Successfully updated Decimal Places setting for Account Id {0}.", _accountId))
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetDecimalPlaces",
					 String.Format("Failed to update Decimal Places setting for Account Id {0}.", _accountId))
				End If
			End If

			Return settingResult
		End Function

		''' <summary>Sets the Currency Symbol to be used for the account.</summary>
		''' <param name="value">The Currency Symbol to be used for the account.</param>
		''' <returns>An instance of the <see cref="Result" /> class.</returns>
		Public Function SetSymbol(ByVal value As String) As Result
			Dim settingResult As Result = Nothing
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetSymbol",
			 String.Format("Attempting to set the Currency Symbol for Account Id {0}.", _accountId))

			'If the Currency Symbol has not changed then don't bother saving it
			If Symbol = value Then
				' VB string equality treats Nothing and an empty string as equal, so either value
				' matches an unset symbol and nothing is saved.
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetSymbol",
				 String.Format("No data has changed for the Currency Symbol for Account Id {0}. A save is not required.",
							   _accountId))

				'return a successful status
				settingResult = New Result()
				settingResult.SetResponse(ResponseStatus.responseSuccess, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4",
								   "BillingSettingSuccess", String.Format("settingname={0}", "CurrencySymbol"))
			Else
				settingResult = ParentAccountBilling.SetString("CurrencySymbol", value)

				If settingResult.Status() = ResponseStatus.responseSuccess Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetSymbol",
					 String.Format("Successfully updated Currency Symbol setting for Account Id {0}.", _accountId))
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetSymbol",
					 String.Format("Failed to update Currency Symbol setting for Account Id {0}.", _accountId))
				End If
			End If

			Return settingResult
		End Function

		''' <summary>Sets the Currency Symbol Position to be used for the account.</summary>
		''' <param name="value">The Currency Symbol Position to be used for the account.</param>
		''' <returns>An instance of the <see cref="Result" /> class.</returns>
		Public Function SetSymbolPosition(ByVal value As CurrencySymbolPositionEnum) As Result
			Dim settingResult As Result = Nothing
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetSymbolPosition",
			 String.Format("Attempting to set the Currency Symbol Position for Account Id {0}.", _accountId))

			'If the Currency Symbol Position has not changed then don't bother saving it
			If SymbolPosition = value Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetSymbolPosition",
				 String.Format(
					"No data has changed for the Currency Symbol Position for Account Id {0}. A save is not required.",
					_accountId))

				'return a successful status
				settingResult = New Result()
				settingResult.SetResponse(ResponseStatus.responseSuccess, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4",
								   "BillingSettingSuccess", String.Format("settingname={0}", "CurrencySymbolPosition"))
			Else
				' Saved as the decimal text of the byte value, e.g. "2", which is the form the
				' getter's CByte expects.
				settingResult = ParentAccountBilling.SetString("CurrencySymbolPosition", CStr(CType(value, Byte)))

				If settingResult.Status() = ResponseStatus.responseSuccess Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetSymbolPosition",
					 String.Format("Successfully updated Currency Symbol Position setting for Account Id {0}.",
								   _accountId))
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetSymbolPosition",
					 String.Format("Failed to update Currency Symbol Position setting for Account Id {0}.",
								   _accountId))
				End If
			End If

			Return settingResult
		End Function
	End Class
End Namespace
