Imports RALNELOR.Mobile.Interfaces
Imports System.Net.Http
Imports System.Net
Imports Plugin.Connectivity
Imports Plugin.Connectivity.Abstractions
Imports RALNELOR.Mobile.Massive

Public Class UserService
    Inherits ServiceBase

    Implements IUserService


    Private log As IAppLog
    ''' <summary>
    ''' Every method in the class writes its request and failure traces through this log, which the
    ''' constructor sets to the shared MemoryAppLog instance.
    ''' </summary>
    Sub New()
        ' The base service is built from the LoginURL of a newly created AppState.
        MyBase.New(New AppState().LoginURL)
        log = MemoryAppLog.Instance

    End Sub

    ''' <summary>
    ''' Turns a ServiceResult into a MobileAuth so callers never receive Nothing. A payload is
    ''' returned only when success is True and the payload exists. For example, success True with a
    ''' Nothing payload still yields cid 0 with err copied from sr.error, which may itself be
    ''' Nothing.
    ''' </summary>
    Private Function UnwrapResult(ByVal sr As ServiceResult(Of MobileAuth)) As MobileAuth
        log.Log("Unwrap {0}", sr IsNot Nothing)
        If Not (sr Is Nothing) Then
            If sr.success AndAlso (sr.payload IsNot Nothing) Then
                log.Log("Unwrap {0} {1}", sr.success, sr.payload)
                Return sr.payload
            Else
                log.Log("Unwrap {0} {1}", sr.success, sr.error)
                Return New MobileAuth() With {.cid = 0, .err = sr.error}
            End If
        Else
            Return New MobileAuth() With {.cid = 0, .err = "Unwrap Result Failed. ServiceResult is nothing"}
        End If
    End Function

    ''' <summary>
    ''' Reports the Plugin.Connectivity connection state; UserChartTemplates checks it before
    ''' sending any request.
    ''' </summary>
    Function isNetworkReachable() As Boolean Implements IUserService.isNetworkReachable
        Return CrossConnectivity.Current.IsConnected
    End Function
    ''' <summary>
    ''' Introduced to support the rewrite. Preserve syntax for legacy calls
    ''' </summary>
    Private Function getAppInfoParams(ByVal appInfo As IAppInfo, Optional question As Boolean = False) As String
        ' Builds the shared query fragment in a fixed order: appID, clientV, deviceModel,
        ' platform, deviceID, osVersion. The flag is handed to URLBuilder. LOGIN and UPDATELOGIN
        ' have no parameters of their own and pass True, while the callers that already start a
        ' query with "?email=" or "?name=" keep the default False.
        Dim ub As New URLBuilder(question)

        ub.Append("appID", appInfo.AppID)
        ub.Append("clientV", appInfo.ClientVersion)
        ub.Append("deviceModel", appInfo.Device.Model)
        ub.Append("platform", appInfo.Device.Platform.ToString)
        ub.Append("deviceID", appInfo.Device.DeviceID.ToString)
        ub.Append("osVersion", appInfo.Device.Version.ToString)
        Return ub.ToString
    End Function

    Async Function LoginAsync(ByVal un As String, ByVal pw As String, appInfo As IAppInfo) As Task(Of MobileAuth) Implements IUserService.LoginAsync
        Try

            ' The credentials go in the form-encoded POST body, not in the address.
            Dim path As String = getApiUrl(String.Format("LOGIN{0}", getAppInfoParams(appInfo, True)), True)

            log.Log("POST {0}", path)


            ' The raw response text is deserialized with Newtonsoft. If that yields Nothing,
            ' UnwrapResult takes its "ServiceResult is nothing" branch.
            Dim result As ServiceResult(Of MobileAuth) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ServiceResult(Of MobileAuth))(Await HTTPPost.PostAsync(path, New Dictionary(Of String, String) From {{"u", un}, {"p", pw}}))


            Return UnwrapResult(result)

        Catch ex As Exception
            ' Any failure, whether network, HTTP or JSON, is reduced to cid 0 and a fixed
            ' connection message. The full exception goes only to the log.
            log.Log("Exception {0}", ex.ToString)
            Return New MobileAuth() With {.cid = 0, .err = "Server currently unavailable. Please check your internet connection"}

        End Try
    End Function


    ''' <summary>
    ''' Sends every account field as a GET query parameter. Each value is URL-encoded first so that
    ''' characters such as "&amp;" or "=" cannot split the query; for example "a&amp;b" becomes
    ''' "a%26b".
    ''' </summary>
    Public Async Function Create(name As String, email As String, pw As String, verify As String, optIn As Boolean, appInfo As IAppInfo) As Task(Of MobileAuth) Implements IUserService.Create
        pw = WebUtility.UrlEncode(pw)
        email = WebUtility.UrlEncode(email)
        verify = WebUtility.UrlEncode(verify)
        name = WebUtility.UrlEncode(name)

        Try
            Dim path As String = String.Format("CreateAccount?name={0}&email={1}&pass={2}&verify={3}&optIn={4}{5}", name, email, pw, verify, optIn, getAppInfoParams(appInfo))

            log.Log("GET {0}", path.Replace("&pass=" & pw & "&verify=" & verify, "&pass=***&verify=***"))


            ' Unlike the other GET calls, getApiUrl is applied here, after logging and with its
            ' default second argument, so the log shows only the relative path.
            Dim result As ServiceResult(Of MobileAuth) = Await HTTPGet.GetAsync(Of ServiceResult(Of MobileAuth))(getApiUrl(path))

            Return UnwrapResult(result)

        Catch ex As Exception
            log.Log("Exception {0}", ex.ToString)
            Return New MobileAuth() With {.cid = 0, .err = "Server currently unavailable. Please check your internet connection"}
        End Try

    End Function

    ''' <summary>
    ''' Checks that email address is not taken. Returns cid=0 if taken
    ''' </summary>
    Public Async Function EmailExists(email As String, appInfo As IAppInfo) As Task(Of MobileAuth) Implements IUserService.EmailExists
        email = WebUtility.UrlEncode(email)
        Try

            Dim path As String = getApiUrl(String.Format("EmailExists?email={0}{1}", email, getAppInfoParams(appInfo)))


            log.Log("GET {0}", path)

            Dim result As ServiceResult(Of MobileAuth) = Await HTTPGet.GetAsync(Of ServiceResult(Of MobileAuth))(path)

            Return UnwrapResult(result)

        Catch ex As Exception
            log.Log("Exception {0}", ex.ToString)
            ' Unlike LoginAsync, this error text carries the encoded email and the full exception
            ' text back to the caller.
            Return New MobileAuth() With {.cid = 0, .err = String.Format("Email Exists failed for {0}. {1}", email, ex.ToString)}

        End Try
    End Function

    ''' <summary>
    ''' New ReAuthentication method. Updates device information in the database
    ''' </summary>
    Public Async Function ReAuthenticate(appInfo As IAppInfo) As Task(Of MobileAuth) Implements IUserService.ReAuthenticate
        Try

            ' UPDATELOGIN carries only the device and app parameters and no credentials.
            Dim path As String = getApiUrl(String.Format("UPDATELOGIN{0}", getAppInfoParams(appInfo, True)), True)
            log.Log("GET {0}", path)

            Dim result As ServiceResult(Of MobileAuth) = Await HTTPGet.GetAsync(Of ServiceResult(Of MobileAuth))(path)

            Return UnwrapResult(result)

        Catch ex As Exception
            ' Errors from this call go to both the console and the app log.
            Console.WriteLine(String.Format("ReAuth Error {0}", ex))
            log.Log("Exception {0}", ex.ToString)
            Return New MobileAuth() With {.cid = 0, .err = String.Format("Error connecting to server: {0}", ex.ToString)}

        End Try
    End Function

    ''' <summary>
    ''' When the device is offline, this method invokes noNetwork and returns an empty data list
    ''' without sending a request. Otherwise it returns the server's response unchanged. Exceptions,
    ''' including a Nothing callback while offline, give an empty list with err set to ex.Message.
    ''' </summary>
    Public Async Function UserChartTemplates(noNetwork As Action) As Task(Of JSONServiceResponse(Of List(Of NameIDPair))) Implements IUserService.UserChartTemplates
        Try
            If Me.isNetworkReachable = False Then
                noNetwork.Invoke()
                'Raise Not Authenticated event if we aren't connected to the network
                Return New JSONServiceResponse(Of List(Of NameIDPair)) With {.data = New List(Of NameIDPair)}
            End If

            ' This request is built with getURL rather than getApiUrl and carries no app
            ' parameters.
            Dim path As String = getURL("USERTEMPLATES", True)
            log.Log("GET {0}", path)
            Return Await HTTPGet.GetAsync(Of JSONServiceResponse(Of List(Of NameIDPair)))(path)

        Catch ex As Exception
            log.Log("Exception {0}", ex.ToString)
            Return New JSONServiceResponse(Of List(Of NameIDPair)) With {.data = New List(Of NameIDPair), .err = ex.Message}

        End Try

    End Function

    ''' <summary>
    ''' Follows the same encode, build, GET and unwrap sequence as EmailExists, but on failure it
    ''' returns the fixed connection message.
    ''' </summary>
    Public Async Function ForgotPassword(email As String, appInfo As IAppInfo) As Task(Of MobileAuth) Implements IUserService.ForgotPassword
        email = WebUtility.UrlEncode(email)
        Try

            Dim path As String = getApiUrl(String.Format("ForgotPassword?email={0}{1}", email, getAppInfoParams(appInfo)))

            log.Log("GET {0}", path)

            Dim result As ServiceResult(Of MobileAuth) = Await HTTPGet.GetAsync(Of ServiceResult(Of MobileAuth))(path)

            Return UnwrapResult(result)

        Catch ex As Exception
            log.Log("Exception {0}", ex.ToString)
            Return New MobileAuth() With {.cid = 0, .err = "Server currently unavailable. Please check your internet connection"}

        End Try


    End Function

    ''' <summary>
    ''' The branches written here never return Nothing: failure, a missing payload and exceptions
    ''' all give an empty list. A successful payload is passed back as it came from deserialization.
    ''' </summary>
    Public Async Function BrokerageAccounts() As Task(Of IEnumerable(Of BrokerageAccount)) Implements IUserService.BrokerageAccounts

        Try
            Dim path As String = getApiUrl("BrokerageAccounts?mob=true", True)

            log.Log("GET {0}", path)


            Dim result As ServiceResult(Of IEnumerable(Of BrokerageAccount)) = Await HTTPGet.GetAsync(Of ServiceResult(Of IEnumerable(Of BrokerageAccount)))(path)

            If result IsNot Nothing AndAlso result.success Then
                ' The success test repeats the outer check, so only a Nothing payload can reach
                ' the Else branch.
                If result.success AndAlso (result.payload IsNot Nothing) Then
                    Return result.payload
                Else
                    Return New List(Of BrokerageAccount)
                End If
            Else
                Return New List(Of BrokerageAccount)
            End If


        Catch ex As Exception
            log.Log("Exception {0}", ex.ToString)
            Return New List(Of BrokerageAccount)
        End Try

    End Function


End Class
