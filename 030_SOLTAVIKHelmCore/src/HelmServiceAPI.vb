' Serves a named API call for one set of credentials and writes the reply into a caller-supplied
' XML string. GetResponse checks that user name, account name and password are present, logs in
' through Login.Connect, and passes the resulting Login to ExecuteAPIMethod, which picks an API
' helper by method name. Read calls return the helper's own XML on success. Write calls and every
' failure are reduced to a BasicResult, whose code and description are set by the helper methods
' in this class. The returned Result and the XML are separate outputs.
Option Explicit On

Imports SOLTAVIK.Helm.Response

Public Class HelmServiceAPI : Inherits HelmDataObject


#Region " Class Constants "

    Private Const ClassName As String = "HelmServiceAPI"

#End Region


#Region " Private Fields "

    ''' <summary>
    ''' Credentials are set only by the three-argument constructor. With the parameterless
    ''' constructor they stay Nothing, and GetResponse rejects every call.
    ''' </summary>
    Private _MethodName As String
    Private _UserName As String
    Private _AccountName As String
    Private _Password As String


#End Region


#Region " Constructors "

    Public Sub New()
        ' Both dates passed to the base are today's date at midnight.
        MyBase.New(Date.Now.Date, Date.Now.Date)
    End Sub

    Public Sub New(ByVal UserName As String, ByVal AccountName As String, ByVal Password As String)
        MyBase.New(Date.Now.Date, Date.Now.Date)
        _UserName = UserName
        _AccountName = AccountName
        _Password = Password
    End Sub

#End Region

#Region " Public Methods "

    Public Overrides ReadOnly Property Key() As String
        Get
            Return _MethodName
        End Get
    End Property

    ''' <summary>
    ''' Always builds a failure reply with code -2147220270 and the message as ResultData, for
    ''' example "Action does not exist: Foo". The returned Result comes from the serializer, so its
    ''' status shows whether the XML was written, not that the call was invalid.
    ''' </summary>
    Public Function InvalidCall(ByVal ErrorMessage As String, ByRef XML As String) As Result

        Dim rtn As New Result()
        Dim objResult As New BasicResult

        objResult.ResultCode = "-2147220270"
        objResult.ResultDescription = "Failed"
        objResult.ResultData = ErrorMessage

        rtn = HelmSerializer.Serialize(objResult, XML)

        Return rtn

    End Function

    ''' <summary>
    ''' Maps a helper's Result onto the reply. Success gives code "0" and "OK"; any other status
    ''' gives -2147220270 and "Failed". ResultData always carries rst.StatusDescription. As in
    ''' InvalidCall, the return value reports only on serialization.
    ''' </summary>
    Public Function GetBasicResult(ByVal rst As Result, ByRef XML As String) As Result

        Dim rtn As New Result()
        Dim objResult As New BasicResult

        If rst.Status = ResponseStatus.Success Then
            objResult.ResultCode = "0"
            objResult.ResultDescription = "OK"
        Else
            objResult.ResultCode = "-2147220270"
            objResult.ResultDescription = "Failed"
        End If
        objResult.ResultData = rst.StatusDescription

        rtn = HelmSerializer.Serialize(objResult, XML)

        Return rtn

    End Function


    ''' <summary>
    ''' Writes code "-", the status description as the description and an empty ResultData, whatever
    ''' the status of rst.
    ''' </summary>
    Public Function ReturnSuccess(ByVal rst As Result, ByRef XML As String) As Result

        Dim rtn As New Result()
        Dim objResult As New BasicResult

        objResult.ResultCode = "-"
        objResult.ResultDescription = rst.StatusDescription
        objResult.ResultData = ""

        rtn = HelmSerializer.Serialize(objResult, XML)

        Return rtn

    End Function


    ''' <summary>
    ''' rtn holds Login.Connect's Result only until it is replaced by the result of ExecuteAPIMethod
    ''' or InvalidCall, so a login failure reaches the caller only through the XML text.
    ''' Login.Connect fills lgn by reference, and every helper receives that Login.
    ''' </summary>
    Public Function GetResponse(ByVal MethodName As String, ByVal Params As Hashtable, ByRef XML As String) As Result
        Dim rtn As New Result()

        Dim blnValidUser As Boolean = True

        Dim lgn As Login = Nothing
        ' All three credentials must be non-empty before Login.Connect is tried. Or does not
        ' short-circuit, so every value is read; Nothing counts as empty.
        If String.IsNullOrEmpty(_UserName) Or String.IsNullOrEmpty(_Password) Or String.IsNullOrEmpty(_AccountName) Then
            blnValidUser = False
        Else
            rtn = Login.Connect(_UserName, _AccountName, _Password, lgn)
            If rtn.Status = ResponseStatus.Success Then
                blnValidUser = True
            Else
                blnValidUser = False
            End If
        End If

        If blnValidUser Then

            rtn = ExecuteAPIMethod(lgn, MethodName, Params, XML)

        Else
            rtn = InvalidCall("Username or Password missing or incorrect", XML)
        End If

        Return rtn

    End Function

#End Region

    ''' <summary>
    ''' Dispatches on the method name. For Get calls, the helper's Create result decides the XML: on
    ''' Success the helper's ResultsXML is used, otherwise a BasicResult. Add, Delete, Suspend and
    ''' password calls always produce a BasicResult. The Result returned is the helper's, except for
    ''' unknown names, where it is InvalidCall's. The return value of GetBasicResult is discarded.
    ''' </summary>
    Private Function ExecuteAPIMethod(ByVal LoginRef As Login, ByVal MethodName As String, ByVal Params As Hashtable, ByRef XML As String) As Result
        Dim rst As New Result()

        Select Case MethodName

            ' GetUser and GetUsers run the same code, so the Params table alone decides what
            ' APIUsers.Create returns.
            Case "GetUser"

                Dim userApi As New APIUsers

                rst = userApi.Create(LoginRef, Params)

                If rst.Status = ResponseStatus.Success Then
                    XML = userApi.ResultsXML
                Else
                    GetBasicResult(rst, XML)
                End If

            Case "GetUsers"

                Dim userApi As New APIUsers

                rst = userApi.Create(LoginRef, Params)

                If rst.Status = ResponseStatus.Success Then
                    XML = userApi.ResultsXML
                Else
                    GetBasicResult(rst, XML)
                End If

            Case "AddUser"

                Dim userApi As New APIUsers
                Dim objAcc As Account = Nothing

                ' AddNew fills objAcc here, but only the AddUserAndDomains branch goes on to use
                ' the created object.
                rst = userApi.AddNew(LoginRef, Params, objAcc)
                GetBasicResult(rst, XML)

            Case "DeleteUser"

                Dim userApi As New APIUsers

                rst = userApi.Delete(LoginRef, Params)
                GetBasicResult(rst, XML)

            Case "SuspendUser"

                Dim userApi As New APIUsers

                rst = userApi.Suspend(LoginRef, Params)
                GetBasicResult(rst, XML)

            Case "UnSuspendUser"

                Dim userApi As New APIUsers

                rst = userApi.UnSuspend(LoginRef, Params)
                GetBasicResult(rst, XML)

            Case "GetDomains"

                Dim domainApi As New APIDomains

                rst = domainApi.Create(LoginRef, Params)

                If rst.Status = ResponseStatus.Success Then
                    XML = domainApi.ResultsXML
                Else
                    GetBasicResult(rst, XML)
                End If

            Case "AddDomain"

                Dim domainApi As New APIDomains
                Dim objDom As Domain = Nothing

                rst = domainApi.AddNew(LoginRef, Params, objDom)
                GetBasicResult(rst, XML)

            Case "DeleteDomain"

                Dim domainApi As New APIDomains

                rst = domainApi.Delete(LoginRef, Params)
                GetBasicResult(rst, XML)

            Case "AddSubDomain"

                Dim domainApi As New APIDomains
                Dim objSubDom As SubDomain = Nothing

                rst = domainApi.AddNewSubDomain(LoginRef, Params, objSubDom)
                GetBasicResult(rst, XML)

            Case "DeleteSubDomain"

                Dim domainApi As New APIDomains

                rst = domainApi.DeleteSubDomain(LoginRef, Params)
                GetBasicResult(rst, XML)

            Case "GetPlans"

                Dim planApi As New APIPlans

                rst = planApi.Create(LoginRef, Params)

                If rst.Status = ResponseStatus.Success Then
                    XML = planApi.ResultsXML
                Else
                    GetBasicResult(rst, XML)
                End If

            Case "GetPackages"

                Dim packageApi As New APIPackages

                rst = packageApi.Create(LoginRef, Params)

                If rst.Status = ResponseStatus.Success Then
                    XML = packageApi.ResultsXML
                Else
                    GetBasicResult(rst, XML)
                End If

            Case "AddPackage"

                Dim packageApi As New APIPackages
                Dim objPackage As Package = Nothing

                rst = packageApi.AddNew(LoginRef, Params, objPackage)
                GetBasicResult(rst, XML)

            Case "DeletePackage"

                Dim packageApi As New APIPackages

                rst = packageApi.Delete(LoginRef, Params)
                GetBasicResult(rst, XML)

            Case "GetExtraFeatures"

                Dim featureApi As New APIExtraFeatures

                rst = featureApi.Create(LoginRef, Params)

                If rst.Status = ResponseStatus.Success Then
                    XML = featureApi.ResultsXML
                Else
                    GetBasicResult(rst, XML)
                End If

            Case "AddExtraFeature"

                Dim featureApi As New APIExtraFeatures
                Dim objExtraFeature As PackageExtraFeature = Nothing

                rst = featureApi.AddNew(LoginRef, Params, objExtraFeature)
                GetBasicResult(rst, XML)

            Case "DeleteExtraFeature"

                Dim featureApi As New APIExtraFeatures

                rst = featureApi.Delete(LoginRef, Params)
                GetBasicResult(rst, XML)

            Case "AddUserAndDomains"
                ' This is a special case of add users where we pass the same parameters for users, packages and domains to this call
                ' and if each step succeeds the next one is added
                Dim userApi As New APIUsers
                Dim objAcc As Account = Nothing

                ' The chain stops at the first failure, and rst then holds that step's Result, so
                ' the reply describes the failing step. For example, if the user is added but the
                ' package step fails, the XML has code -2147220270 with the package step's
                ' StatusDescription. The user added in the first step is not removed by this
                ' method.
                rst = userApi.AddNew(LoginRef, Params, objAcc)
                ' A caller-supplied USERACCOUNTNUMBER is replaced. The
                ' caller's Params table is changed in place.
                If rst.Status = ResponseStatus.Success Then
                    ' add a pkg if succesful
                    Params("USERACCOUNTNUMBER") = objAcc.Name

                    Dim packageApi As New APIPackages
                    Dim objPackage As Package = Nothing

                    rst = packageApi.AddNew(LoginRef, Params, objPackage)
                    ' PACKAGEID is set the same way, so a caller-supplied PACKAGEID is
                    ' replaced.
                    If rst.Status = ResponseStatus.Success Then
                        ' add the domain with the packageID
                        Params("PACKAGEID") = objPackage.PackageId.ToString()

                        Dim domainApi As New APIDomains
                        Dim objDom As Domain = Nothing

                        rst = domainApi.AddNew(LoginRef, Params, objDom)
                    End If
                End If
                GetBasicResult(rst, XML)

            Case "UpdateUserPassword"

                Dim userApi As New APIUsers

                rst = userApi.ChangePassword(LoginRef, Params)
                GetBasicResult(rst, XML)

            ' Any name not listed above ends up here and gets an InvalidCall reply that names it.
            Case Else
                rst = InvalidCall("Action does not exist: " & MethodName, XML)

        End Select


        Return rst

    End Function

End Class
