' Calls a remote payment and banking service over JSON. Every public method first resolves
' credentials, falling back to the company settings given to the constructor. It then fills a
' request with company and PSU identifiers and posts it to ApiUrl joined with the endpoint name
' held in ApiMethodName. Each method sets ApiMethodName before the URL is built, and
' PosaljiBezOdgovora reads the value that CancelPayment and BulkPayments set just before calling
' it. Data methods turn a success body into a typed result and an HTTP error body into a result
' carrying ErrorResponse.
#Region "Imports"

Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

#End Region

''' <summary>
''' One instance serves every endpoint: the constructor fixes the base URL and SoftwareId, while
''' ApiMethodName is rewritten on each call, so its value only has meaning inside the call that set
''' it.
''' </summary>
Public Class MerTppApi

#Region "Properties"

    ''' <summary>
    ''' Sent as softwareId in every request body this class builds; assigning it after construction
    ''' affects later calls.
    ''' </summary>
    Public Property SoftwareId As String
    ''' <summary>
    ''' Read only in the constructor, so changing it afterwards moves neither ApiUrl nor SoftwareId.
    ''' </summary>
    Public Property Production As Boolean
    Public Property ConnectionString As String

    ''' <summary>
    ''' Status codes grouped for callers to classify a payment as refused; a code found in neither
    ''' this array nor ePaymentDoneStatuses belongs to neither group.
    ''' </summary>
    Public ePaymentRejectedStatuses As String() = {"BLCK", "CANC", "RJCT"}
    ''' <summary>
    ''' Codes counted as finished; together with ePaymentRejectedStatuses the two arrays hold five
    ''' distinct codes with no overlap.
    ''' </summary>
    Public ePaymentDoneStatuses As String() = {"ACCC", "ACSC"}

#End Region

#Region "Private Properties"

    ''' <summary>
    ''' Base address used only if the constructor skips its production branch; because it ends in a
    ''' slash, Path.Combine puts the endpoint name directly after it.
    ''' </summary>
    Private ApiUrl As String = "https://testapi.e-plati.hr/api/v1/"
    ''' <summary>
    ''' Endpoint name appended to ApiUrl. Each public method assigns it before building its request,
    ''' and PosaljiBezOdgovora has no name of its own, so it uses whatever its caller left here.
    ''' </summary>
    Private ApiMethodName As String = String.Empty

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Keeps the company settings, which later calls use for default credentials and every company
    ''' or PSU identifier.
    ''' </summary>
    Public Sub New(ByVal bOpcijeTvrtka As Tipovi.OpcijeTvrtka)

        kOpcijeTvrtka = bOpcijeTvrtka
        ' Starts with the test id, which the branch below replaces when Production holds.
        Me.SoftwareId = "Test-001"
        Me.Production = True

        ' Production is set to True on the line above, so this branch runs on every construction:
        ' ApiUrl becomes the company's MerTpp_ProductionUrl and SoftwareId ends as
        ' "InFakturiranje-001".
        If Production Then
            ApiUrl = bOpcijeTvrtka.MerTpp_ProductionUrl
            Me.SoftwareId = "InFakturiranje-001"
        End If

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Sends the whole list in one request to the Payments endpoint and deserializes the reply
    ''' straight into MerTppGetBasketPaymentsResponse, without wrapping it as the list-returning
    ''' methods do.
    ''' </summary>
    Public Function Payments(inPayments As List(Of Payment), Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetBasketPaymentsResponse
        ' String.IsNullOrEmpty treats both Nothing and the empty default as not given, so passing
        ' "" sends the stored company credential rather than an empty one.
        If String.IsNullOrEmpty(strUserName) Then
            strUserName = kOpcijeTvrtka.MerTpp_UserName
        End If
        If String.IsNullOrEmpty(strPassword) Then
            strPassword = kOpcijeTvrtka.MerTpp_Password
        End If

        Dim response As MerTppGetBasketPaymentsResponse
        Dim error_ As MerTppErrorResponse = Nothing

        ApiMethodName = "Payments"
        ' The company's OIB goes out as companyId. inPayments is sent as given, so an empty list
        ' posts an empty payments array, while Nothing leaves the field out under
        ' NullValueHandling.Ignore.
        Dim postData As New MerTppPaymentRequest With {
            .username = strUserName,
            .password = strPassword,
            .companyBu = kOpcijeTvrtka.MerTpp_companyBu,
            .companyId = kOpcijeTvrtka.OIB,
            .psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId,
            .psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType,
            .psuId = kOpcijeTvrtka.MerTpp_psuId,
            .psuIdType = kOpcijeTvrtka.MerTpp_psuIdType,
            .payments = inPayments,
            .softwareId = Me.SoftwareId
        }

        ' Ignore leaves properties holding Nothing out of the JSON instead of writing null;
        ' Indented only adds whitespace, which the byte count of the write below includes.
        Dim settings As JsonSerializerSettings = New JsonSerializerSettings With {
            .Formatting = Formatting.Indented,
            .NullValueHandling = NullValueHandling.Ignore
        }

        Dim postDataString As String = JsonConvert.SerializeObject(postData, settings)

        Dim request As HttpWebRequest = HttpWebRequest.Create(Path.Combine(ApiUrl, ApiMethodName))
        request.Method = "POST"
        request.ContentType = "application/json"
        ' A fresh GUID is made on each call, so calling again after a failure sends a different
        ' request id.
        request.Headers.Add("X-Request-ID", Guid.NewGuid.ToString)

        ' The length is the UTF-8 byte count, not the string length: a body containing "Čakovec"
        ' has 7 characters but 8 bytes, because Č takes two. The request stream is opened outside
        ' the Try, so a failure to connect throws to the caller instead of producing an
        ' ErrorResponse.
        request.GetRequestStream().Write(Encoding.UTF8.GetBytes(postDataString), 0, Encoding.UTF8.GetBytes(postDataString).Count)

        Dim webResponse As HttpWebResponse = Nothing
        Try
            ' GetResponse throws WebException for HTTP error statuses as well as for network
            ' faults; only the former carry ex.Response.
            webResponse = request.GetResponse()
            Dim reader = New StreamReader(webResponse.GetResponseStream())

            Dim responseString As String = reader.ReadToEnd()
            ' A body that is not valid JSON for this type raises a Json.NET exception, which this
            ' Catch does not handle, so it reaches the caller.
            response = JsonConvert.DeserializeObject(Of MerTppGetBasketPaymentsResponse)(responseString)
        Catch ex As WebException
            ' With no reply, such as a timeout, error_ stays Nothing and response is never
            ' assigned, so the method returns Nothing.
            If Not ex.Response Is Nothing Then
                Using stream As New StreamReader(ex.Response.GetResponseStream())
                    ' The error body is parsed only as MerTppErrorResponse; if it is not JSON, the
                    ' parse exception leaves the method.
                    error_ = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(stream.ReadToEnd())
                End Using
            End If
        Finally
            ' Closing the response also releases its stream, including the one the StreamReader
            ' above was reading.
            If Not webResponse Is Nothing Then
                webResponse.Close()
            End If
        End Try

        ' An error replaces any result: the caller gets a new object with only ErrorResponse set
        ' here, so checking ErrorResponse first tells failure from success.
        If Not error_ Is Nothing Then
            response = New MerTppGetBasketPaymentsResponse With {.ErrorResponse = error_}
        End If

        Return response

    End Function

    ''' <summary>
    ''' Uses the same endpoint and body shape as Payments, with the single payment wrapped in a
    ''' list. The reply body is read as one PaymentStatus, rather than as the basket response
    ''' Payments expects.
    ''' </summary>
    Public Function Payment(inPayment As Payment, Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetPaymentResponse
        If String.IsNullOrEmpty(strUserName) Then
            strUserName = kOpcijeTvrtka.MerTpp_UserName
        End If
        If String.IsNullOrEmpty(strPassword) Then
            strPassword = kOpcijeTvrtka.MerTpp_Password
        End If

        Dim response As MerTppGetPaymentResponse
        Dim error_ As MerTppErrorResponse = Nothing

        ApiMethodName = "Payments"
        ' This gives a list of one. A Nothing inPayment still yields one element, which Json.NET
        ' writes as null inside the array, because NullValueHandling applies only to object
        ' properties.
        Dim payments As New List(Of Payment)
        payments.Add(inPayment)
        Dim postData As MerTppPaymentRequest = New MerTppPaymentRequest With {
            .username = strUserName,
            .password = strPassword,
            .companyBu = kOpcijeTvrtka.MerTpp_companyBu,
            .companyId = kOpcijeTvrtka.OIB,
            .psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId,
            .psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType,
            .psuId = kOpcijeTvrtka.MerTpp_psuId,
            .psuIdType = kOpcijeTvrtka.MerTpp_psuIdType,
            .payments = payments,
            .softwareId = Me.SoftwareId
        }

        Dim settings As JsonSerializerSettings = New JsonSerializerSettings With {
            .Formatting = Formatting.Indented,
            .NullValueHandling = NullValueHandling.Ignore
        }

        Dim postDataString As String = JsonConvert.SerializeObject(postData, settings)

        Dim request As HttpWebRequest = HttpWebRequest.Create(Path.Combine(ApiUrl, ApiMethodName))
        request.Method = "POST"
        request.ContentType = "application/json"
        request.Headers.Add("X-Request-ID", Guid.NewGuid.ToString)

        request.GetRequestStream().Write(Encoding.UTF8.GetBytes(postDataString), 0, Encoding.UTF8.GetBytes(postDataString).Count)

        Dim webResponse As HttpWebResponse = Nothing
        Try
            webResponse = request.GetResponse()
            Dim reader = New StreamReader(webResponse.GetResponseStream())

            Dim responseString As String = reader.ReadToEnd()
            ' The status object is wrapped into .payment; the result has no ErrorResponse unless
            ' the Catch path replaces the whole object.
            response = New MerTppGetPaymentResponse With {.payment = JsonConvert.DeserializeObject(Of PaymentStatus)(responseString)}
        Catch ex As WebException
            If Not ex.Response Is Nothing Then
                Using stream As New StreamReader(ex.Response.GetResponseStream())
                    error_ = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(stream.ReadToEnd())
                End Using
            End If

        Finally
            If Not webResponse Is Nothing Then
                webResponse.Close()
            End If
        End Try

        If Not error_ Is Nothing Then
            response = New MerTppGetPaymentResponse With {.ErrorResponse = error_}
        End If

        Return response

    End Function

    ''' <summary>
    ''' Lists payments from the getPayments endpoint for a date range; the reply is read as a JSON
    ''' array of PaymentStatus.
    ''' </summary>
    Public Function GetPayments(dateFrom As Date, dateTo As Date, Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetPaymentsResponse
        If String.IsNullOrEmpty(strUserName) Then
            strUserName = kOpcijeTvrtka.MerTpp_UserName
        End If
        If String.IsNullOrEmpty(strPassword) Then
            strPassword = kOpcijeTvrtka.MerTpp_Password
        End If

        ApiMethodName = "getPayments"
        Dim error_ As MerTppErrorResponse = Nothing
        Dim postData As New MerTppGetPaymentsRequest With {
            .username = strUserName,
            .password = strPassword,
            .companyBu = kOpcijeTvrtka.MerTpp_companyBu,
            .companyId = kOpcijeTvrtka.OIB,
            .psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId,
            .psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType,
            .psuId = kOpcijeTvrtka.MerTpp_psuId,
            .psuIdType = kOpcijeTvrtka.MerTpp_psuIdType,
            .softwareId = Me.SoftwareId,
            .merDateFrom = dateFrom,
            .merDateTo = dateTo
        }

        ' DateFormatString cuts merDateFrom and merDateTo to year-month-day, so any time part of
        ' dateFrom or dateTo is dropped. GetBankStatements and GetTransactions do not set it and
        ' send Json.NET's default ISO 8601 text, time included.
        Dim settings As JsonSerializerSettings = New JsonSerializerSettings With {
            .Formatting = Formatting.Indented,
            .NullValueHandling = NullValueHandling.Ignore,
            .DateFormatString = "yyyy-MM-dd"
        }

        Dim postDataString As String = JsonConvert.SerializeObject(postData, settings)

        Dim request As HttpWebRequest = HttpWebRequest.Create(Path.Combine(ApiUrl, ApiMethodName))
        request.Method = "POST"
        request.ContentType = "application/json"
        request.Headers.Add("X-Request-ID", Guid.NewGuid.ToString)

        request.GetRequestStream().Write(Encoding.UTF8.GetBytes(postDataString), 0, Encoding.UTF8.GetBytes(postDataString).Count)

        Dim webResponse As HttpWebResponse = Nothing
        Dim response As MerTppGetPaymentsResponse
        Try
            webResponse = request.GetResponse()
            Dim reader = New StreamReader(webResponse.GetResponseStream())
            Dim responseString As String = reader.ReadToEnd()
            ' An empty JSON array gives an empty list, while a body of literal null leaves
            ' payments as Nothing.
            response = New MerTppGetPaymentsResponse With {.payments = JsonConvert.DeserializeObject(Of List(Of PaymentStatus))(responseString)}
        Catch ex As WebException
            If Not ex.Response Is Nothing Then
                Using stream As New StreamReader(ex.Response.GetResponseStream())
                    error_ = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(stream.ReadToEnd())
                End Using
            End If

        Finally
            If Not webResponse Is Nothing Then
                webResponse.Close()
            End If
        End Try

        If Not error_ Is Nothing Then
            response = New MerTppGetPaymentsResponse With {.ErrorResponse = error_}
        End If

        Return response

    End Function

    ''' <summary>
    ''' Looks up one payment by the service id, the ERP id or both; an id passed as Nothing is
    ''' omitted from the body by NullValueHandling.Ignore, so only the other id is sent.
    ''' </summary>
    Public Function GetPaymentStatus(merPaymentId As String, merERPPaymentId As String, Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetPaymentStatusResponse
        If String.IsNullOrEmpty(strUserName) Then
            strUserName = kOpcijeTvrtka.MerTpp_UserName
        End If
        If String.IsNullOrEmpty(strPassword) Then
            strPassword = kOpcijeTvrtka.MerTpp_Password
        End If

        Dim response As MerTppGetPaymentStatusResponse
        Dim error_ As MerTppErrorResponse = Nothing

        ApiMethodName = "getPaymentStatus"
        Dim postData As New MerTppGetPaymentStatusRequest With {
            .username = strUserName,
            .password = strPassword,
            .companyBu = kOpcijeTvrtka.MerTpp_companyBu,
            .companyId = kOpcijeTvrtka.OIB,
            .psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId,
            .psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType,
            .psuId = kOpcijeTvrtka.MerTpp_psuId,
            .psuIdType = kOpcijeTvrtka.MerTpp_psuIdType,
            .softwareId = Me.SoftwareId,
            .merPaymentId = merPaymentId,
            .merERPPaymentId = merERPPaymentId
        }

        Dim settings As JsonSerializerSettings = New JsonSerializerSettings With {
            .Formatting = Formatting.Indented,
            .NullValueHandling = NullValueHandling.Ignore
        }

        Dim postDataString As String = JsonConvert.SerializeObject(postData, settings)

        Dim request As HttpWebRequest = HttpWebRequest.Create(Path.Combine(ApiUrl, ApiMethodName))
        request.Method = "POST"
        request.ContentType = "application/json"
        request.Headers.Add("X-Request-ID", Guid.NewGuid.ToString)

        request.GetRequestStream().Write(Encoding.UTF8.GetBytes(postDataString), 0, Encoding.UTF8.GetBytes(postDataString).Count)

        Dim webResponse As HttpWebResponse = Nothing
        Try
            webResponse = request.GetResponse()
            Dim reader = New StreamReader(webResponse.GetResponseStream())

            Dim responseString As String = reader.ReadToEnd()
            ' The reply is the status object itself, not wrapped in another type.
            response = JsonConvert.DeserializeObject(Of MerTppGetPaymentStatusResponse)(responseString)
        Catch ex As WebException
            If Not ex.Response Is Nothing Then
                Using stream As New StreamReader(ex.Response.GetResponseStream())
                    error_ = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(stream.ReadToEnd())
                End Using
            End If
        Finally
            If Not webResponse Is Nothing Then
                webResponse.Close()
            End If
        End Try

        If Not error_ Is Nothing Then
            response = New MerTppGetPaymentStatusResponse With {.ErrorResponse = error_}
        End If

        Return response

    End Function

    ''' <summary>
    ''' Builds the same request body type as GetPaymentStatus; only the endpoint name and the
    ''' response type differ.
    ''' </summary>
    Public Function GetPaymentDetails(merPaymentId As String, merERPPaymentId As String, Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetPaymentDetailsResponse
        If String.IsNullOrEmpty(strUserName) Then
            strUserName = kOpcijeTvrtka.MerTpp_UserName
        End If
        If String.IsNullOrEmpty(strPassword) Then
            strPassword = kOpcijeTvrtka.MerTpp_Password
        End If

        ' Set before the body is built; the order only matters in that it must come before the
        ' Path.Combine call below.
        ApiMethodName = "getPaymentDetails"

        Dim response As MerTppGetPaymentDetailsResponse
        Dim error_ As MerTppErrorResponse = Nothing

        Dim postData As New MerTppGetPaymentStatusRequest With {
            .username = strUserName,
            .password = strPassword,
            .companyBu = kOpcijeTvrtka.MerTpp_companyBu,
            .companyId = kOpcijeTvrtka.OIB,
            .psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId,
            .psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType,
            .psuId = kOpcijeTvrtka.MerTpp_psuId,
            .psuIdType = kOpcijeTvrtka.MerTpp_psuIdType,
            .softwareId = Me.SoftwareId,
            .merPaymentId = merPaymentId,
            .merERPPaymentId = merERPPaymentId
        }

        Dim settings As JsonSerializerSettings = New JsonSerializerSettings With {
            .Formatting = Formatting.Indented,
            .NullValueHandling = NullValueHandling.Ignore
        }

        Dim postDataString As String = JsonConvert.SerializeObject(postData, settings)

        Dim request As HttpWebRequest = HttpWebRequest.Create(Path.Combine(ApiUrl, ApiMethodName))
        request.Method = "POST"
        request.ContentType = "application/json"
        request.Headers.Add("X-Request-ID", Guid.NewGuid.ToString)

        request.GetRequestStream().Write(Encoding.UTF8.GetBytes(postDataString), 0, Encoding.UTF8.GetBytes(postDataString).Count)

        Dim webResponse As HttpWebResponse = Nothing
        Try
            webResponse = request.GetResponse()
            Dim reader = New StreamReader(webResponse.GetResponseStream())

            Dim responseString As String = reader.ReadToEnd()
            ' Read straight into the details type, in the same way GetPaymentStatus reads its own
            ' type.
            response = JsonConvert.DeserializeObject(Of MerTppGetPaymentDetailsResponse)(responseString)
        Catch ex As WebException
            If Not ex.Response Is Nothing Then
                Using stream As New StreamReader(ex.Response.GetResponseStream())
                    error_ = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(stream.ReadToEnd())
                End Using
            End If
        Finally
            If Not webResponse Is Nothing Then
                webResponse.Close()
            End If
        End Try

        If Not error_ Is Nothing Then
            response = New MerTppGetPaymentDetailsResponse With {.ErrorResponse = error_}
        End If

        Return response

    End Function

    ''' <summary>
    ''' Cancels one waiting payment, found by either id as in GetPaymentStatus. True when the
    ''' service took the call; False when it refused it (for example a payment already booked).
    ''' </summary>
    Public Function CancelPayment(merPaymentId As String, merERPPaymentId As String, Optional strUserName As String = "", Optional strPassword As String = "") As Boolean
        ' This must be set before PosaljiBezOdgovora runs, since that helper builds its URL from
        ' this field.
        ApiMethodName = "deletePayment"

        If String.IsNullOrEmpty(strUserName) Then
            strUserName = kOpcijeTvrtka.MerTpp_UserName
        End If
        If String.IsNullOrEmpty(strPassword) Then
            strPassword = kOpcijeTvrtka.MerTpp_Password
        End If

        ' Only the two ids are filled here; the helper adds credentials and identifiers, and an id
        ' passed as Nothing is left out of the JSON.
        Return PosaljiBezOdgovora(New MerTppGetPaymentStatusRequest With {.merPaymentId = merPaymentId, .merERPPaymentId = merERPPaymentId}, strUserName, strPassword)
    End Function

    ''' <summary>
    ''' Submits a list of payments as one bulk order. True when the service took the call, False
    ''' when it refused it.
    ''' </summary>
    Public Function BulkPayments(inPayments As List(Of Payment), Optional strUserName As String = "", Optional strPassword As String = "") As Boolean
        ' This endpoint is separate from the one Payments uses; PosaljiBezOdgovora reads the name
        ' from this field.
        ApiMethodName = "bulkPayments"

        If String.IsNullOrEmpty(strUserName) Then
            strUserName = kOpcijeTvrtka.MerTpp_UserName
        End If
        If String.IsNullOrEmpty(strPassword) Then
            strPassword = kOpcijeTvrtka.MerTpp_Password
        End If

        ' An empty list posts an empty payments array. The Boolean result tells only whether the
        ' call was accepted and carries no per-payment outcome.
        Return PosaljiBezOdgovora(New MerTppPaymentRequest With {.payments = inPayments}, strUserName, strPassword)
    End Function

    ''' <summary>
    ''' Fills in the credentials and identifiers as the other methods do and posts the body to
    ''' ApiMethodName. The reply body is not read: True when the service answered with a success
    ''' status, False when it answered with an error status. A service that cannot be reached
    ''' throws to the caller, as the request stream is opened outside the Try.
    ''' </summary>
    Private Function PosaljiBezOdgovora(postData As MerTppBaseRequest, strUserName As String, strPassword As String) As Boolean
        ' Overwrites anything the caller put in these members, so callers fill only the
        ' endpoint-specific fields such as ids or payments.
        With postData
            .username = strUserName
            .password = strPassword
            .companyBu = kOpcijeTvrtka.MerTpp_companyBu
            .companyId = kOpcijeTvrtka.OIB
            .psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId
            .psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType
            .psuId = kOpcijeTvrtka.MerTpp_psuId
            .psuIdType = kOpcijeTvrtka.MerTpp_psuIdType
            .softwareId = Me.SoftwareId
        End With

        Dim settings As JsonSerializerSettings = New JsonSerializerSettings With {
            .Formatting = Formatting.Indented,
            .NullValueHandling = NullValueHandling.Ignore
        }

        ' Serialized after the With block so the JSON carries the identifiers just assigned.
        Dim postDataString As String = JsonConvert.SerializeObject(postData, settings)

        Dim request As HttpWebRequest = HttpWebRequest.Create(Path.Combine(ApiUrl, ApiMethodName))
        request.Method = "POST"
        request.ContentType = "application/json"
        request.Headers.Add("X-Request-ID", Guid.NewGuid.ToString)

        request.GetRequestStream().Write(Encoding.UTF8.GetBytes(postDataString), 0, Encoding.UTF8.GetBytes(postDataString).Count)

        Try
            ' The reply is closed unread to free the connection; any status for which GetResponse
            ' returns without throwing counts as True.
            request.GetResponse().Close()
            Return True
        Catch ex As WebException
            If Not ex.Response Is Nothing Then
                ' Closing the error response releases the connection even though its body is
                ' discarded.
                ex.Response.Close()
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the company's bank accounts from the getAccounts endpoint; the reply is read as a JSON
    ''' array of BankAccount.
    ''' </summary>
    Public Function GetAccounts(Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetAccountsResponse
        If String.IsNullOrEmpty(strUserName) Then
            strUserName = kOpcijeTvrtka.MerTpp_UserName
        End If
        If String.IsNullOrEmpty(strPassword) Then
            strPassword = kOpcijeTvrtka.MerTpp_Password
        End If

        Dim response As MerTppGetAccountsResponse
        Dim error_ As MerTppErrorResponse = Nothing

        ApiMethodName = "getAccounts"
        ' consentStatus is sent as 1, the same value GetBankStatements and GetTransactions send.
        Dim postData As New MerTppGetAccountsRequest With {
            .username = strUserName,
            .password = strPassword,
            .companyBu = kOpcijeTvrtka.MerTpp_companyBu,
            .companyId = kOpcijeTvrtka.OIB,
            .psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId,
            .psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType,
            .psuId = kOpcijeTvrtka.MerTpp_psuId,
            .psuIdType = kOpcijeTvrtka.MerTpp_psuIdType,
            .softwareId = Me.SoftwareId,
            .consentStatus = 1
        }

        Dim settings As JsonSerializerSettings = New JsonSerializerSettings With {
            .Formatting = Formatting.Indented,
            .NullValueHandling = NullValueHandling.Ignore
        }

        Dim postDataString As String = JsonConvert.SerializeObject(postData, settings)

        Dim request As HttpWebRequest = HttpWebRequest.Create(Path.Combine(ApiUrl, ApiMethodName))
        request.Method = "POST"
        request.ContentType = "application/json"
        request.Headers.Add("X-Request-ID", Guid.NewGuid.ToString)

        request.GetRequestStream().Write(Encoding.UTF8.GetBytes(postDataString), 0, Encoding.UTF8.GetBytes(postDataString).Count)

        Dim webResponse As HttpWebResponse = Nothing
        Try
            webResponse = request.GetResponse()
            Dim reader = New StreamReader(webResponse.GetResponseStream())

            Dim responseString As String = reader.ReadToEnd()
            ' The top level of the reply must be a JSON array; a top-level object makes Json.NET
            ' throw while filling the list, and that exception is not caught here.
            response = New MerTppGetAccountsResponse With {.accounts = JsonConvert.DeserializeObject(Of List(Of BankAccount))(responseString)}
        Catch ex As WebException
            If Not ex.Response Is Nothing Then
                Using stream As New StreamReader(ex.Response.GetResponseStream())
                    error_ = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(stream.ReadToEnd())
                End Using
            End If
        Finally
            If Not webResponse Is Nothing Then
                webResponse.Close()
            End If
        End Try

        If Not error_ Is Nothing Then
            response = New MerTppGetAccountsResponse With {.ErrorResponse = error_}
        End If

        Return response

    End Function

    ''' <summary>
    ''' ApiMethodName is set first here, before credentials; nothing reads it until the URL is
    ''' built, so this order has no effect.
    ''' </summary>
    Public Function GetBankStatements(dateFrom As Date, dateTo As Date, Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetBankStatmentsResponse
        ApiMethodName = "getBankStatements"

        If String.IsNullOrEmpty(strUserName) Then
            strUserName = kOpcijeTvrtka.MerTpp_UserName
        End If

        If String.IsNullOrEmpty(strPassword) Then
            strPassword = kOpcijeTvrtka.MerTpp_Password
        End If

        Dim response As MerTppGetBankStatmentsResponse
        Dim error_ As MerTppErrorResponse = Nothing

        Dim postData As New MerTppGetBankStatementsRequest With {
            .username = strUserName,
            .password = strPassword,
            .companyBu = kOpcijeTvrtka.MerTpp_companyBu,
            .companyId = kOpcijeTvrtka.OIB,
            .psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId,
            .psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType,
            .psuId = kOpcijeTvrtka.MerTpp_psuId,
            .psuIdType = kOpcijeTvrtka.MerTpp_psuIdType,
            .softwareId = Me.SoftwareId,
            .consentStatus = 1,
            .merDateFrom = dateFrom,
            .merDateTo = dateTo
        }

        Dim settings As JsonSerializerSettings = New JsonSerializerSettings With {
            .Formatting = Formatting.Indented,
            .NullValueHandling = NullValueHandling.Ignore
        }

        Dim postDataString As String = JsonConvert.SerializeObject(postData, settings)

        Dim request As HttpWebRequest = HttpWebRequest.Create(Path.Combine(ApiUrl, ApiMethodName))
        request.Method = "POST"
        request.ContentType = "application/json"
        request.Headers.Add("X-Request-ID", Guid.NewGuid.ToString)

        request.GetRequestStream().Write(Encoding.UTF8.GetBytes(postDataString), 0, Encoding.UTF8.GetBytes(postDataString).Count)

        Dim webResponse As HttpWebResponse = Nothing
        Try
            webResponse = request.GetResponse()
            Dim reader = New StreamReader(webResponse.GetResponseStream())

            Dim responseString As String = reader.ReadToEnd()
            ' Each array element becomes a BankStatement in .items; a body of literal null leaves
            ' items as Nothing.
            response = New MerTppGetBankStatmentsResponse With {.items = JsonConvert.DeserializeObject(Of List(Of BankStatement))(responseString)}
        Catch ex As WebException
            If Not ex.Response Is Nothing Then
                Using stream As New StreamReader(ex.Response.GetResponseStream())
                    error_ = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(stream.ReadToEnd())
                End Using
            End If
        Finally
            If Not webResponse Is Nothing Then
                webResponse.Close()
            End If
        End Try

        If Not error_ Is Nothing Then
            response = New MerTppGetBankStatmentsResponse With {.ErrorResponse = error_}
        End If

        Return response

    End Function

    ''' <summary>
    ''' ownerAccount is a single IBAN string, and an empty value or Nothing sends no account at all.
    ''' The date range is serialized with its time part, as described for GetPayments.
    ''' </summary>
    Public Function GetTransactions(dateFrom As Date, dateTo As Date, ownerAccount As String, Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetTransactionsResponse
        If String.IsNullOrEmpty(strUserName) Then
            strUserName = kOpcijeTvrtka.MerTpp_UserName
        End If
        If String.IsNullOrEmpty(strPassword) Then
            strPassword = kOpcijeTvrtka.MerTpp_Password
        End If

        Dim response As MerTppGetTransactionsResponse
        Dim error_ As MerTppErrorResponse = Nothing

        ApiMethodName = "getTransactions"

        ' bookingStatus is fixed to "booked", so this method never requests any other booking
        ' state.
        Dim postData As New MerTppGetTransactionsRequest With {
            .username = strUserName,
            .password = strPassword,
            .companyBu = kOpcijeTvrtka.MerTpp_companyBu,
            .companyId = kOpcijeTvrtka.OIB,
            .psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId,
            .psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType,
            .psuId = kOpcijeTvrtka.MerTpp_psuId,
            .psuIdType = kOpcijeTvrtka.MerTpp_psuIdType,
            .softwareId = Me.SoftwareId,
            .bookingStatus = "booked",
            .merDateFrom = dateFrom,
            .merDateTo = dateTo,
            .consentStatus = 1
        }

        ' When ownerAccount is empty, postData.ownerAccount keeps its default, and if that is
        ' Nothing it is omitted from the JSON, so no account is sent.
        If Not String.IsNullOrEmpty(ownerAccount) Then
            postData.ownerAccount = New OwnerAccount With {.iban = ownerAccount}
        End If

        Dim settings As JsonSerializerSettings = New JsonSerializerSettings With {
            .Formatting = Formatting.Indented,
            .NullValueHandling = NullValueHandling.Ignore
        }

        Dim postDataString As String = JsonConvert.SerializeObject(postData, settings)

        Dim request As HttpWebRequest = HttpWebRequest.Create(Path.Combine(ApiUrl, ApiMethodName))
        request.Method = "POST"
        request.ContentType = "application/json"
        request.Headers.Add("X-Request-ID", Guid.NewGuid.ToString)

        request.GetRequestStream().Write(Encoding.UTF8.GetBytes(postDataString), 0, Encoding.UTF8.GetBytes(postDataString).Count)

        Dim webResponse As HttpWebResponse = Nothing
        Try
            webResponse = request.GetResponse()
            Dim reader = New StreamReader(webResponse.GetResponseStream())

            Dim responseString As String = reader.ReadToEnd()
            response = New MerTppGetTransactionsResponse With {.Items = JsonConvert.DeserializeObject(Of List(Of AccountTransactionReport))(responseString)}
        Catch ex As WebException
            If Not ex.Response Is Nothing Then
                Using stream As New StreamReader(ex.Response.GetResponseStream())
                    error_ = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(stream.ReadToEnd())
                End Using
            End If
        Finally
            If Not webResponse Is Nothing Then
                webResponse.Close()
            End If
        End Try

        If Not error_ Is Nothing Then
            response = New MerTppGetTransactionsResponse With {.ErrorResponse = error_}
        End If

        Return response

    End Function

    ''' <summary>
    ''' Requests a consent URL for the given IBANs; each string becomes an OwnerAccount with only
    ''' iban set, in the input order.
    ''' </summary>
    Public Function GetConsentURL(debtorAccount As List(Of String), Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetConsentUrlResponse
        If String.IsNullOrEmpty(strUserName) Then
            strUserName = kOpcijeTvrtka.MerTpp_UserName
        End If
        If String.IsNullOrEmpty(strPassword) Then
            strPassword = kOpcijeTvrtka.MerTpp_Password
        End If

        ApiMethodName = "getConsentURL"

        Dim error_ As MerTppErrorResponse = Nothing

        ' debtorAccount starts as a new empty list so the loop can add to it; an empty input list
        ' is still sent as an empty array, because only Nothing is dropped.
        Dim postData As New MerTppGetConsentUrlRequest With {
            .username = strUserName,
            .password = strPassword,
            .companyBu = kOpcijeTvrtka.MerTpp_companyBu,
            .companyId = kOpcijeTvrtka.OIB,
            .psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId,
            .psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType,
            .psuId = kOpcijeTvrtka.MerTpp_psuId,
            .psuIdType = kOpcijeTvrtka.MerTpp_psuIdType,
            .softwareId = Me.SoftwareId,
            .debtorAccount = New List(Of OwnerAccount)
        }

        ' A Nothing debtorAccount throws NullReferenceException here, before any request is made;
        ' duplicate IBANs pass through unchanged.
        For Each iban As String In debtorAccount
            postData.debtorAccount.Add(New OwnerAccount With {.iban = iban})
        Next iban

        Dim settings As JsonSerializerSettings = New JsonSerializerSettings With {
            .Formatting = Formatting.Indented,
            .NullValueHandling = NullValueHandling.Ignore
        }

        Dim postDataString As String = JsonConvert.SerializeObject(postData, settings)

        Dim request As HttpWebRequest = HttpWebRequest.Create(Path.Combine(ApiUrl, ApiMethodName))
        request.Method = "POST"
        request.ContentType = "application/json"
        request.Headers.Add("X-Request-ID", Guid.NewGuid.ToString)

        request.GetRequestStream().Write(Encoding.UTF8.GetBytes(postDataString), 0, Encoding.UTF8.GetBytes(postDataString).Count)

        Dim webResponse As HttpWebResponse = Nothing
        Try
            webResponse = request.GetResponse()
            Dim reader = New StreamReader(webResponse.GetResponseStream())

            Dim responseString As String = reader.ReadToEnd()
            ' Assigns the function's implicit return variable, which plays the role that response
            ' plays in the other methods.
            GetConsentURL = JsonConvert.DeserializeObject(Of MerTppGetConsentUrlResponse)(responseString)
        Catch ex As WebException
            If Not ex.Response Is Nothing Then
                Using stream As New StreamReader(ex.Response.GetResponseStream())
                    error_ = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(stream.ReadToEnd())
                End Using
            End If
        Finally
            If Not webResponse Is Nothing Then
                webResponse.Close()
            End If
        End Try

        If Not error_ Is Nothing Then
            ' The error wrapper overwrites any value assigned in the Try, in the same way as the
            ' other methods.
            GetConsentURL = New MerTppGetConsentUrlResponse With {.ErrorResponse = error_}
        End If

        ' Returns the parsed reply, the error wrapper, or Nothing when the call failed with no
        ' reply and neither assignment ran.
        Return GetConsentURL

    End Function

    ''' <summary>
    ''' Lists consents for the company; ApiMethodName is set before the credential fallback, which
    ''' has no effect on the outcome.
    ''' </summary>
    Public Function GetConsents(Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetConsentsResponse
        Dim response As MerTppGetConsentsResponse
        Dim error_ As MerTppErrorResponse = Nothing

        ApiMethodName = "getConsents"

        If String.IsNullOrEmpty(strUserName) Then
            strUserName = kOpcijeTvrtka.MerTpp_UserName
        End If

        If String.IsNullOrEmpty(strPassword) Then
            strPassword = kOpcijeTvrtka.MerTpp_Password
        End If

        ' The PSU identifiers the other methods send are not filled here; any left as Nothing are
        ' omitted from the JSON.
        Dim postData As New MerTppBaseRequest With {
            .username = strUserName,
            .password = strPassword,
            .companyId = kOpcijeTvrtka.OIB,
            .companyBu = kOpcijeTvrtka.MerTpp_companyBu,
            .softwareId = Me.SoftwareId
        }

        Dim settings As JsonSerializerSettings = New JsonSerializerSettings With {
            .Formatting = Formatting.Indented,
            .NullValueHandling = NullValueHandling.Ignore
        }

        Dim postDataString As String = JsonConvert.SerializeObject(postData, settings)

        Dim request As HttpWebRequest = HttpWebRequest.Create(Path.Combine(ApiUrl, ApiMethodName))
        request.Method = "POST"
        request.ContentType = "application/json"
        request.Headers.Add("X-Request-ID", Guid.NewGuid.ToString)

        request.GetRequestStream().Write(Encoding.UTF8.GetBytes(postDataString), 0, Encoding.UTF8.GetBytes(postDataString).Count)

        Dim webResponse As HttpWebResponse = Nothing
        Try
            webResponse = request.GetResponse()
            Dim reader = New StreamReader(webResponse.GetResponseStream())

            Dim responseString As String = reader.ReadToEnd()
            ' Each array element becomes a Consent in Items; an empty array gives an empty list.
            response = New MerTppGetConsentsResponse With {.Items = JsonConvert.DeserializeObject(Of List(Of Consent))(responseString)}
        Catch ex As WebException
            If Not ex.Response Is Nothing Then
                Using stream As New StreamReader(ex.Response.GetResponseStream())
                    error_ = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(stream.ReadToEnd())
                End Using
            End If
        Finally
            If Not webResponse Is Nothing Then
                webResponse.Close()
            End If
        End Try

        If Not error_ Is Nothing Then
            ' As elsewhere, an error reply discards nothing useful, because the Try never assigned
            ' response on that path.
            response = New MerTppGetConsentsResponse With {.ErrorResponse = error_}
        End If

        Return response

    End Function

#End Region

End Class
