Imports System.Text
Imports SOLTAVIK.Base 
Imports SOLTAVIK.Language
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security

Namespace Billing

#Region " Deferred Payment Status Collection "

    ''' <summary>
    ''' Represents a collection of all Deferred Payment Status.
    ''' </summary>
    Public NotInheritable Class DeferredPaymentStatusCollection
        Inherits HelmObjectList(Of DeferredPaymentStatus)

        ''' <summary>
        ''' Used as the class name in every log entry this class writes.
        ''' </summary>
        Private Const ClassName As String = "DeferredPaymentStatusCollection"

#Region " Inner Class Implementation "

#Region " Construction "

        ''' <summary>
        ''' Initializes a new instance of the DeferredPaymentStatusCollection class.
        ''' </summary>
        ''' <remarks>The collection constructor only creates the collection. It does not populate it.</remarks>
        Public Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Gets a reference to the selected Deferred Payment Status in the collection.
        ''' </summary>
        ''' <param name="Index">The index of the item to retrieve.</param>
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As DeferredPaymentStatus
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' Gets a reference to the selected Deferred Payment Status in the collection.
        ''' </summary>
        ''' <param name="DeferredPaymentStatusId">The Deferred Payment Type Id value that identifies the item to retrieve.</param>
        Public Overloads ReadOnly Property Entry(ByVal DeferredPaymentStatusId As Integer) As DeferredPaymentStatus
            Get
                Dim DeferredPaymentStatusRef As DeferredPaymentStatus = Nothing
                Dim ResultRef As Result = Nothing

                Try
                    ' A cache miss falls back to the database, and the loaded item is then cached
                    ' in this collection. Later lookups for the same id need no database call.
                    If Not Me.Contains(DeferredPaymentStatusId, DeferredPaymentStatusRef) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Deferred Payment Type Id {0} is not in the collection. Attempting to retrieve the Deferred Payment Type from the database.", DeferredPaymentStatusId))
                        ResultRef = DeferredPaymentStatusEngine.GetInstance.GetDeferredPaymentStatus(DeferredPaymentStatusId, DeferredPaymentStatusRef)
                        ' Only a successful lookup that returns a non-null item is added. The
                        ' caller still receives whatever reference the engine set.
                        If ResultRef.Status = ResponseStatus.Success AndAlso Not DeferredPaymentStatusRef Is Nothing Then
                            Me.Add(DeferredPaymentStatusRef)
                        End If
                    End If

                Catch Ex As Exception
                    ' The exception is logged and swallowed, so callers never see it from this
                    ' property and must check the returned reference for Nothing.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Deferred Payment Type Id {1} from the collection.", Ex.Message, DeferredPaymentStatusId))
                End Try

                Return DeferredPaymentStatusRef
            End Get
        End Property

#End Region

#Region " Method Functions "

        ''' <summary>
        ''' Checks if a Deferred Payment Status entry exists in the collection.
        ''' </summary>
        ''' <param name="StatusDescription">The status description to search for.</param>
        Public Overloads Function Exists(ByVal StatusDescription As String) As Boolean
            ' Passes -1 as the id to skip. New, unsaved statuses carry id -1, so this overload
            ' also leaves them out of the search.
            Return Me.Exists(StatusDescription, -1)
        End Function

        ''' <summary>
        ''' Checks if a Deferred Payment Status entry exists in the collection.
        ''' </summary>
        ''' <param name="StatusDescription">The status description to search for.</param>
        ''' <param name="IgnoreThisId">Will ignore the item with this id value during the search.</param>
        Public Overloads Function Exists(ByVal StatusDescription As String, ByVal IgnoreThisId As Integer) As Boolean
            Dim loopStatus As DeferredPaymentStatus

            With Me
                For Each loopStatus In Me
                    ' The description match ignores case and uses the invariant culture, so "Paid"
                    ' and "PAID" count as duplicates on any machine locale. The item whose id
                    ' equals IgnoreThisId is skipped, which lets an edited status keep its own
                    ' description.
                    If loopStatus.DeferredPaymentStatusId <> IgnoreThisId AndAlso _
                        String.Compare(loopStatus.StatusDescription, StatusDescription, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then

                        Return True
                    End If
                Next

                Return False
            End With
        End Function

        ''' <summary>
        ''' Loks up an item in the collection by its Id value and returns it is as a reference variable.
        ''' </summary>
        ''' <param name="DeferredPaymentStatusId">The Id value of the item to search for.</param>
        ''' <param name="DeferredPaymentStatusRef">A reference to the found item, if the search is successful.</param>
        Public Shadows Function Contains(ByVal DeferredPaymentStatusId As Integer, ByRef DeferredPaymentStatusRef As DeferredPaymentStatus) As Boolean
            ' The base collection is keyed by the item's Key, which is the id as a string. The
            ' lookup must use the same ToString form, or no entry will ever match.
            Return MyBase.Contains(DeferredPaymentStatusId.ToString, DeferredPaymentStatusRef)
        End Function

        ''' <summary>
        ''' Creates a new Deferred Payment Status entry and save it to the database.
        ''' </summary>
        ''' <param name="DeferredPaymentTypeId">The Deferred Payment Type for which the status applies to.</param>
        ''' <param name="TriggersPayment">Indicates if this status triggers an online payment.</param>
        ''' <param name="PaymentFailed">If the status will be labeled as failed payments.</param>
        ''' <param name="InitialStatus">If the status will be the initial status.</param>
        ''' <param name="StatusDescription">The status description.</param>
        ''' <param name="OrderNum">The order number.</param>
        ''' <param name="DeferredPaymentStatusRef">A reference to the created entry if successful.</param>
        Public Function Create(ByVal DeferredPaymentTypeId As Integer, ByVal TriggersPayment As Boolean, ByVal PaymentFailed As Boolean, ByVal InitialStatus As Boolean, ByVal StatusDescription As String, ByVal OrderNum As Integer, ByRef DeferredPaymentStatusRef As DeferredPaymentStatus) As Result
            ' The engine fills DeferredPaymentStatusRef. The order of the arguments here differs
            ' from this method's own parameter order.
            Dim ResultRef As Result = DeferredPaymentStatusEngine.GetInstance.Create(DeferredPaymentTypeId, StatusDescription, TriggersPayment, PaymentFailed, InitialStatus, OrderNum, DeferredPaymentStatusRef)

            ' Only a successful create adds the new item to this collection.
            If ResultRef.Status = ResponseStatus.Success Then
                Me.Add(DeferredPaymentStatusRef)
            End If

            Return ResultRef
        End Function

        ''' <summary>
        ''' Deletes a Deferred Payment Status entry from the database.
        ''' </summary>
        ''' <param name="DeferredPaymentStatusId">The Deferred Payment Status Id value to delete.</param>
        Public Function Delete(ByVal DeferredPaymentStatusId As Integer) As Result
            Dim DeferredPaymentStatus As DeferredPaymentStatus
            Dim ResultRef As Result = Nothing

            DeferredPaymentStatus = Nothing
            If Me.Contains(DeferredPaymentStatusId, DeferredPaymentStatus) Then
                ' The item enforces the delete permission, and the result it returns is passed
                ' through unchanged.
                ResultRef = DeferredPaymentStatus.Delete()
            Else
                ' An id that is not in the collection gives an Error result with no message set.
                ' No database call is made in that case.
                ResultRef = New Result()
                ResultRef.Status = ResponseStatus.Error
            End If

            Return ResultRef
        End Function

#End Region

#Region " Other Properties "

        ''' <summary>
        ''' Gets the Deferred Statuses summary warning.
        ''' </summary>
        Public ReadOnly Property StatusSummary() As Result
            Get
                ' Counts statuses flagged as initial. Exactly one is expected.
                Dim InitCount As Integer
                ' Set only when a status that is initial is also flagged as failed.
                Dim HasFailed As Boolean
                ' Counts statuses that trigger payment. Exactly one is expected.
                Dim PaySuccCount As Integer
                Dim WarnMsg As String = ""

                Dim ResultVar As New Result
                Dim Translator As Translator = TranslationEngine.GetInstance.Translation
                Dim WarnMsgBuilder As New StringBuilder

                For Each loopStatus As DeferredPaymentStatus In Me
                    ' Count the number of initial and success status.
                    If loopStatus.InitialStatus Then
                        InitCount += 1

                        If loopStatus.PaymentFailed Then
                            HasFailed = True
                        End If
                    End If

                    If loopStatus.TriggersPayment Then PaySuccCount += 1
                Next

                ' Verify the initial statuses.
                If InitCount = 0 Then
                    ' Each warning is a numbered entry of the same translation group: 1 for no
                    ' initial status, 2 for several, 3 for a trigger-payment count other than one,
                    ' and 5 for the all-clear message.
                    WarnMsgBuilder.Append(Translator.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPayment", 1))
                ElseIf InitCount > 1 Then
                    WarnMsgBuilder.Append(Translator.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPayment", 2))
                End If

                ' Verify the number of success statuses.
                If PaySuccCount <> 1 Then
                    ' Warnings are joined with ", ". For example, two initial statuses and no
                    ' payment trigger give the text of entry 2 followed by ", " and the text of
                    ' entry 3.
                    If WarnMsgBuilder.Length > 0 Then WarnMsgBuilder.Append(", ")
                    WarnMsgBuilder.Append(Translator.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPayment", 3))
                End If

                ' Verify if there is a failed payment status.
                If HasFailed Then
                    If WarnMsgBuilder.Length > 0 Then
                        WarnMsgBuilder.Append(", ")
                        WarnMsgBuilder.Append(Translator.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPayment", 4))
                    End If
                End If

                ' Any warning text makes the whole summary an Error. An empty collection always
                ' ends here, with warnings 1 and 3.
                If WarnMsgBuilder.Length > 0 Then
                    ResultVar.Status = ResponseStatus.Error
                    ResultVar.SetString(WarnMsgBuilder.ToString)
                Else
                    ResultVar.Status = ResponseStatus.Success
                    ResultVar.SetString(Translator.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPayment", 5))
                End If

                Return ResultVar
            End Get
        End Property

#End Region

#End Region

    End Class

#End Region

End Namespace
