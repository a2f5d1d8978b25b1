Imports R_Web.API
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports System.Xml
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports R_Common
Imports BravoVex.API.Authorization
Imports RestSharp
Imports log4net

Namespace Global.BravoVex.API
''' <summary>
''' Shared helpers for XML and JSON conversion, outbound POST calls through WebRequest, RestSharp
''' calls whose failures are collected into an R_Exception, auto-submitting HTML form pages, and
''' copying form values into a model. Many methods take an optional mapper NameValueCollection: its
''' keys are matched case-insensitively against a source name, and the matching value replaces that
''' name.
''' </summary>
Public Class CommonUtility
#Region "XML"

    ''' <summary>
    ''' Every DoSerialize call uses these settings: no XML declaration, document conformance and
    ''' ASCII output. The resulting bytes are decoded with ASCII to match.
    ''' </summary>
    Private Shared ReadOnly WriterSettings As XmlWriterSettings = New XmlWriterSettings() With {.OmitXmlDeclaration = True, .ConformanceLevel = ConformanceLevel.Document, .Encoding = Encoding.ASCII}
    ''' <summary>
    ''' A single empty prefix and namespace pair. Passing it to Serialize stops XmlSerializer from
    ''' writing its default xsi and xsd namespace declarations on the root element.
    ''' </summary>
    Private Shared ReadOnly Namespaces As XmlSerializerNamespaces = New XmlSerializerNamespaces(New XmlQualifiedName() {New XmlQualifiedName("", "")})
    ''' <summary>
    ''' A Nothing object returns Nothing, so DoSerialize never calls GetType on a null reference.
    ''' </summary>
    Public Shared Function XMLSerialize(obj As Object) As String
        If obj Is Nothing Then Return Nothing
        Return DoSerialize(obj)
    End Function
    Private Shared Function DoSerialize(obj As Object) As String
        Using stream = New MemoryStream()
            Using writer As XmlWriter = XmlWriter.Create(stream, WriterSettings)

                ' The serializer is built for the runtime type of obj, not a declared type, so a
                ' derived class is written with its own members.
                Dim serializer = New XmlSerializer(obj.[GetType]())

                serializer.Serialize(writer, obj, Namespaces)

                ' Decodes with ASCII, the same encoding set in WriterSettings.
                Return Encoding.ASCII.GetString(stream.ToArray())
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Null or empty input returns Nothing without creating a serializer. The Class constraint on T
    ''' makes Nothing a valid result.
    ''' </summary>
    Public Shared Function XMLDeserialize(Of T As Class)(data As String) As T
        If String.IsNullOrEmpty(data) Then
            Return Nothing
        End If
        Return DoDeserialize(Of T)(data)
    End Function

    Private Shared Function DoDeserialize(Of T As Class)(data As String) As T
        Using stream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(data))
            ' Deserializes against GetType(T). If the root element does not match what
            ' XmlSerializer expects for T, Deserialize throws InvalidOperationException.
            Dim ser As New XmlSerializer(GetType(T))
            Return CType(ser.Deserialize(stream), T)
        End Using
    End Function

#End Region

#Region "JSON"

    Public Shared Function SerializeObject(ByVal poObject As Object) As String
        ' Wraps Json.NET with its default settings, so DeserializeObject and
        ' ConvertModelToPostData(String) can read the output back.
        Return JsonConvert.SerializeObject(poObject)
    End Function

    Public Shared Function DeserializeObject(Of T As Class)(ByVal pcData As String) As T
        ' ConvertModelToPostData(String) also uses this to read a flat JSON object into a
        ' Dictionary(Of String, String).
        Return JsonConvert.DeserializeObject(Of T)(pcData)
    End Function

#End Region

#Region "POST"
    ''' <summary>
    ''' Sets process-wide ServicePointManager flags, so the change affects every later WebRequest in
    ''' the AppDomain, not just the current one. Each POST and RestSharp method here calls it before
    ''' building its request.
    ''' </summary>
    Private Shared Sub _SetSSL()
        Net.ServicePointManager.Expect100Continue = True
        ' The protocol flags are combined with Or, so negotiation may settle on any of them that
        ' the server also supports.
        Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Ssl3 Or System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12
    End Sub

    ''' <summary>
    ''' Chooses how the body is encoded and which Content-Type header is sent.
    ''' </summary>
    Public Enum eRequestType
        JSON
        FORM_ENCODED
        TXT
    End Enum

    ''' <summary>
    ''' Chooses how GetObjectFromPOSTRequest parses the response body into T.
    ''' </summary>
    Public Enum eResponseType
        JSON
        XML
        TXT
    End Enum

    ''' <summary>
    ''' R_APIRequest maps these values to RestSharp methods and throws for any other value.
    ''' </summary>
    Public Enum E_APIMethod
        GET_MODE
        POST_MODE
        DELETE_MODE
    End Enum

    ''' <summary>
    ''' Selects the log level that _APILog uses on the API logger.
    ''' </summary>
    Private Enum eLogType
        eInfo
        eError
    End Enum

    ''' <summary>
    ''' Posts pcData and returns the raw response text. With FORM_ENCODED, pcData must be a flat
    ''' JSON object, which ConvertModelToPostData turns into key=value pairs. JSON sends pcData
    ''' unchanged, and TXT sends it trimmed. A WebException that carries a response has its body
    ''' logged to the API logger under the provider and function tags, then is rethrown as a plain
    ''' Exception whose message is that body.
    ''' </summary>
    Public Shared Function GetDataFromPOSTRequest(ByVal pcUrl As String, ByVal pcData As String, Optional ByVal peRequestType As eRequestType = eRequestType.FORM_ENCODED, Optional ByVal poHeader As Dictionary(Of String, String) = Nothing, Optional ByVal poQueryString As Dictionary(Of String, String) = Nothing, Optional pcAPIProvider As String = "GENERAL", Optional pcAPIFunction As String = "GENERAL") As String
        Dim loWebResponse As WebResponse = Nothing
        Dim loWebRequest As WebRequest = Nothing

        Dim lcPostData As String
        Dim laByte() As Byte
        Dim loRequestStream As Stream = Nothing
        Dim loPostRequestStream As StreamWriter = Nothing
        Dim loWebResponseStream As StreamReader = Nothing
        Dim lcResponseMessage As String

        Try
            _SetSSL()

            If poQueryString IsNot Nothing Then
                ' Each key and value is trimmed and then URL-encoded. For example, {"id":" 7 ",
                ' "q":"a b"} becomes "id=7" and "q=a+b".
                Dim laFields = poQueryString.Select(Function(x) $"{HttpUtility.UrlEncode(x.Key.Trim)}={HttpUtility.UrlEncode(x.Value.Trim)}").ToArray
                pcUrl += IIf(pcUrl.Contains("?"), "&", "?") + String.Join("&", laFields)
            End If

            loWebRequest = HttpWebRequest.Create(pcUrl)
            loWebRequest.Method = "POST"

            ' Custom headers are added before the request stream is opened. After that point
            ' HttpWebRequest refuses header changes. Restricted headers such as Content-Type throw
            ' through Headers.Add, so those are set via properties below.
            If poHeader IsNot Nothing Then
                For Each loKV In poHeader
                    loWebRequest.Headers.Add(loKV.Key.Trim, loKV.Value.Trim)
                Next
            End If

            'Convert to POST Data
            Select Case peRequestType
                Case eRequestType.FORM_ENCODED
                    ' No mapper is passed here, so the JSON keys are sent exactly as written.
                    lcPostData = ConvertModelToPostData(pcData)
                    Logger.Log.Debug("POST : " & lcPostData.Trim)

                    ' ContentLength comes from the encoded byte count, so it matches exactly what
                    ' is written to the stream next.
                    laByte = System.Text.Encoding.UTF8.GetBytes(lcPostData)

                    loWebRequest.ContentLength = laByte.Length
                    loWebRequest.ContentType = "application/x-www-form-urlencoded"
                    loWebRequest.Headers.Add("Cache-Control", "no-cache")

                    loRequestStream = loWebRequest.GetRequestStream
                    loRequestStream.Write(laByte, 0, laByte.Length)
                    loRequestStream.Close()

                Case eRequestType.JSON
                    lcPostData = pcData
                    Logger.Log.Debug("POST : " & lcPostData.Trim)

                    loWebRequest.ContentType = "application/json"
                    ' A StreamWriter created over a stream writes UTF-8 without a byte order mark
                    ' by default. No ContentLength is set on this path.
                    loPostRequestStream = New StreamWriter(loWebRequest.GetRequestStream)
                    loPostRequestStream.Write(lcPostData)
                    loPostRequestStream.Flush()
                    ' Closing the writer also closes the request stream, and the body must be
                    ' complete before GetResponse is called.
                    loPostRequestStream.Close()

                Case eRequestType.TXT
                    ' Unlike the JSON case, a text body is trimmed before it is sent.
                    lcPostData = pcData.Trim
                    Logger.Log.Debug("POST : " & lcPostData.Trim)

                    loWebRequest.ContentType = "text/plain"
                    loPostRequestStream = New StreamWriter(loWebRequest.GetRequestStream)
                    loPostRequestStream.Write(lcPostData)
                    loPostRequestStream.Flush()
                    loPostRequestStream.Close()
            End Select

            'Get Response
            loWebResponse = loWebRequest.GetResponse
            ' The body is read as text. HttpWebRequest throws a WebException for non-success
            ' statuses, so those never reach this line and go to the Catch instead.
            loWebResponseStream = New StreamReader(loWebResponse.GetResponseStream)
            lcResponseMessage = loWebResponseStream.ReadToEnd

        Catch ex As System.Net.WebException
            ' A WebException with no response, such as a failed name lookup, a refused connection
            ' or a timeout, is written only to the debug log and rethrown as it is.
            If ex.Response Is Nothing Then
                Logger.Log.Debug("EXCEPTION : " & ex.Message.Trim)
                Throw ex
            End If

            ' When a response exists, its body replaces the exception. The body is logged as an
            ' API error and thrown as a new Exception whose Message is the raw body text. The
            ' status code is not carried on the new exception.
            Using resp As WebResponse = ex.Response
                Using data As Stream = resp.GetResponseStream()
                    Using sr As New StreamReader(data)
                        ' lcPostData is reused here to hold the error body.
                        lcPostData = sr.ReadToEnd
                        _APILog(eLogType.eError, lcPostData, pcAPIProvider, pcAPIFunction)
                        Logger.Log.Debug("EXCEPTION : " & lcPostData.Trim)
                        Throw New Exception(lcPostData)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Any other exception passes through. The Finally block below still runs.
            Throw ex
        Finally
            ' Runs on both success and failure. Each object is closed only if it was assigned.
            ' WebRequest itself is not IDisposable, so its reference is simply dropped.
            If loWebRequest IsNot Nothing Then loWebRequest = Nothing

            ' On the normal path the writer and stream were already closed inside the Try. These
            ' calls cover a failure that happens between opening and closing them.
            If loPostRequestStream IsNot Nothing Then
                loPostRequestStream.Close()
                loPostRequestStream.Dispose()
                loPostRequestStream = Nothing
            End If

            If loRequestStream IsNot Nothing Then
                loRequestStream.Close()
                loRequestStream.Dispose()
                loRequestStream = Nothing
            End If

            If loWebResponse IsNot Nothing Then
                loWebResponse.Close()
                loWebResponse.Dispose()
                loWebResponse = Nothing
            End If

            If loWebResponseStream IsNot Nothing Then
                loWebResponseStream.Close()
                loWebResponseStream.Dispose()
                loWebResponseStream = Nothing
            End If
        End Try

        ' Reached only when no exception was thrown, so lcResponseMessage has been assigned by
        ' ReadToEnd.
        Return lcResponseMessage
    End Function

    ''' <summary>
    ''' Generic form of the POST helper: it encodes the DTO of type F according to peRequestType,
    ''' posts it, and parses the reply into T according to peResponseType. The defaults are a
    ''' form-encoded request and an XML response. poMapper renames DTO properties only on the
    ''' FORM_ENCODED path. Errors are handled the same way as in GetDataFromPOSTRequest, and a
    ''' success writes an info line to the API log.
    ''' </summary>
    Public Shared Function GetObjectFromPOSTRequest(Of F As Class, T As Class)(pcUrl As String, poRequestDTO As F, Optional peResponseType As eResponseType = eResponseType.XML, Optional peRequestType As eRequestType = eRequestType.FORM_ENCODED, Optional ByVal poMapper As Specialized.NameValueCollection = Nothing, Optional poHeader As Dictionary(Of String, String) = Nothing, Optional poQueryString As Dictionary(Of String, String) = Nothing, Optional pcAPIProvider As String = "GENERAL", Optional pcAPIFunction As String = "GENERAL") As T
        Dim loWebResponse As WebResponse = Nothing
        Dim loWebRequest As WebRequest = Nothing

        Dim lcPostData As String
        Dim laByte() As Byte
        Dim loRequestStream As Stream = Nothing
        Dim loPostRequestStream As StreamWriter = Nothing
        Dim loWebResponseStream As StreamReader = Nothing
        Dim lcResponseMessage As String
        Dim loReturn As DataSet = Nothing
        Dim loObject As T = Nothing

        Try
            _SetSSL()

            If poQueryString IsNot Nothing Then
                Dim laFields = poQueryString.Select(Function(x) $"{HttpUtility.UrlEncode(x.Key.Trim)}={HttpUtility.UrlEncode(x.Value.Trim)}").ToArray
                pcUrl += IIf(pcUrl.Contains("?"), "&", "?") + String.Join("&", laFields)
            End If

            ' The URL is logged after the query string has been appended, so the debug log shows
            ' the full address.
            Logger.Log.Debug("URL :" & pcUrl)
            loWebRequest = HttpWebRequest.Create(pcUrl)
            loWebRequest.Method = "POST"

            If poHeader IsNot Nothing Then
                For Each loKV In poHeader
                    loWebRequest.Headers.Add(loKV.Key.Trim, loKV.Value.Trim)
                    ' Only header names reach the debug log; values are masked as ***.
                    Logger.Log.Debug($"Header : {loKV.Key.Trim}=***")
                Next
            End If

            'Convert to POST Data
            Select Case peRequestType
                Case eRequestType.FORM_ENCODED
                    ' Property names of F, renamed through poMapper when they match, become the
                    ' form keys. For example, property OrderId = 42 with the mapper entry
                    ' OrderId→order_id gives "order_id=42".
                    lcPostData = ConvertModelToPostData(Of F)(poRequestDTO, poMapper)
                    Logger.Log.Debug("POST : " & lcPostData.Trim)

                    laByte = System.Text.Encoding.UTF8.GetBytes(lcPostData)

                    loWebRequest.ContentLength = laByte.Length
                    loWebRequest.ContentType = "application/x-www-form-urlencoded"
                    loWebRequest.Headers.Add("Cache-Control", "no-cache")

                    loRequestStream = loWebRequest.GetRequestStream
                    loRequestStream.Write(laByte, 0, laByte.Length)
                    loRequestStream.Close()

                Case eRequestType.JSON
                    ' The DTO is serialized with Json.NET default settings. poMapper has no effect
                    ' on this path.
                    lcPostData = JsonConvert.SerializeObject(poRequestDTO)
                    Logger.Log.Debug("POST : " & lcPostData.Trim)

                    loWebRequest.ContentType = "application/json"
                    loPostRequestStream = New StreamWriter(loWebRequest.GetRequestStream)
                    loPostRequestStream.Write(lcPostData)
                    loPostRequestStream.Flush()
                    loPostRequestStream.Close()

                Case eRequestType.TXT
                    ' The body is the DTO's ToString result. For a String DTO that is the string
                    ' itself, sent untrimmed.
                    lcPostData = poRequestDTO.ToString
                    Logger.Log.Debug("POST : " & lcPostData.Trim)

                    loWebRequest.ContentType = "text/plain"
                    loPostRequestStream = New StreamWriter(loWebRequest.GetRequestStream)
                    loPostRequestStream.Write(lcPostData)
                    loPostRequestStream.Flush()
                    loPostRequestStream.Close()
            End Select

            'Get Response
            loWebResponse = loWebRequest.GetResponse
            loWebResponseStream = New StreamReader(loWebResponse.GetResponseStream)
            Select Case peResponseType
                Case eResponseType.XML
                    ' The DataSet infers its tables from the element structure of the reply. Only
                    ' the first table is passed to R_Utility.R_ConvertTo, and FirstOrDefault keeps
                    ' its first item. If the reply yields no table at all, Tables(0) throws.
                    loReturn = New DataSet
                    loReturn.ReadXml(loWebResponseStream)
                    loObject = R_Utility.R_ConvertTo(Of T)(loReturn.Tables(0)).FirstOrDefault
                Case eResponseType.JSON
                    lcResponseMessage = loWebResponseStream.ReadToEnd
                    Logger.Log.Debug("RESPONSE : " & lcResponseMessage.Trim)

                    loObject = JsonConvert.DeserializeObject(Of T)(lcResponseMessage)
                Case eResponseType.TXT
                    ' The text is held as Object so that it can be assigned to loObject of type T
                    ' through late binding. That assignment succeeds only when T can hold a
                    ' String; otherwise it throws InvalidCastException.
                    Dim loResponseMessage As Object = loWebResponseStream.ReadToEnd
                    Logger.Log.Debug("RESPONSE : " + loResponseMessage.Trim)
                    loObject = loResponseMessage
            End Select
            ' Logged for every response type, but only after parsing succeeds. A parse failure
            ' skips this line and leaves through the general Catch.
            _APILog(eLogType.eInfo, "Response Succes", pcAPIProvider, pcAPIFunction)
        Catch ex As System.Net.WebException
            If ex.Response Is Nothing Then
                Logger.Log.Debug("EXCEPTION : " & ex.Message.Trim)
                Throw ex
            End If

            Using resp As WebResponse = ex.Response
                Using data As Stream = resp.GetResponseStream()
                    Using sr As New StreamReader(data)
                        lcPostData = sr.ReadToEnd
                        _APILog(eLogType.eError, lcPostData, pcAPIProvider, pcAPIFunction)
                        Logger.Log.Debug("EXCEPTION : " & lcPostData.Trim)
                        Throw New Exception(lcPostData)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            If loWebRequest IsNot Nothing Then loWebRequest = Nothing

            If loPostRequestStream IsNot Nothing Then
                loPostRequestStream.Close()
                loPostRequestStream.Dispose()
                loPostRequestStream = Nothing
            End If

            If loRequestStream IsNot Nothing Then
                loRequestStream.Close()
                loRequestStream.Dispose()
                loRequestStream = Nothing
            End If

            If loWebResponse IsNot Nothing Then
                loWebResponse.Close()
                loWebResponse.Dispose()
                loWebResponse = Nothing
            End If

            ' The DataSet exists only on the XML path, and it is cleared and disposed here after
            ' the conversion has run.
            If loReturn IsNot Nothing Then
                loReturn.Clear()
                loReturn.Dispose()
                loReturn = Nothing
            End If

            If loWebResponseStream IsNot Nothing Then
                loWebResponseStream.Close()
                loWebResponseStream.Dispose()
                loWebResponseStream = Nothing
            End If
        End Try

        Return loObject
    End Function

    ''' <summary>
    ''' Sets API_Provider and API_Function in log4net's LogicalThreadContext before writing, so
    ''' appender layouts that reference those properties see the current call's values. The values
    ''' stay set on that context until the next call overwrites them. Both arguments are trimmed, so
    ''' neither may be Nothing.
    ''' </summary>
    Private Shared Sub _APILog(ByVal peType As eLogType, ByVal pcMessage As String, ByVal pcAPIProvider As String, ByVal pcAPIFunction As String)
        log4net.LogicalThreadContext.Properties("API_Provider") = pcAPIProvider.Trim
        log4net.LogicalThreadContext.Properties("API_Function") = pcAPIFunction.Trim
        Select Case peType
            Case eLogType.eInfo
                APILogger.Log.Info(pcMessage.Trim)
            Case eLogType.eError
                APILogger.Log.Error(pcMessage.Trim)
            ' Any other value is logged at Info level.
            Case Else
                APILogger.Log.Info(pcMessage.Trim)
        End Select
    End Sub

    ''' <summary>
    ''' Builds a form-urlencoded string from a flat JSON object. Values are trimmed and URL-encoded;
    ''' keys are renamed through poMapper but never encoded. For example, {"name":"A B","code":null}
    ''' with the mapper entry name→full_name gives "full_name=A+B&amp;code=".
    ''' </summary>
    Public Shared Function ConvertModelToPostData(ByVal pcPar As String, Optional ByVal poMapper As Specialized.NameValueCollection = Nothing) As String
        Dim lcPostData As String = ""
        ' The input must be one JSON object with scalar values. A nested object or array cannot be
        ' read into a String value, and Json.NET throws.
        Dim laItems As Dictionary(Of String, String) = DeserializeObject(Of Dictionary(Of String, String))(pcPar)

        For Each loItem As KeyValuePair(Of String, String) In laItems
            Dim lcItemKey As String = loItem.Key.Trim
            If poMapper IsNot Nothing Then
                ' Mapper keys are compared ignoring case, and the first match wins. The mapper's
                ' value is used verbatim as the outgoing field name.
                Dim lcField As String = poMapper.AllKeys.Where(Function(x) x.Equals(lcItemKey, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
                If lcField IsNot Nothing Then
                    lcItemKey = poMapper.Item(lcField)
                End If
            End If
            Dim item As String = HttpUtility.UrlEncode(If(loItem.Value, "").Trim)
            ' "&" goes before every pair except the first. Each pair contains "=", so lcPostData
            ' is never blank once the first pair has been added.
            lcPostData += IIf(String.IsNullOrWhiteSpace(lcPostData), "", "&") & lcItemKey.Trim & "=" & item.Trim
        Next

        Return lcPostData
    End Function

    ''' <summary>
    ''' Reflection-based overload. It reads the properties that TypeDescriptor reports for the
    ''' declared type F (not the runtime type of poPar), in that collection's order. Each value is
    ''' converted with ToString, URL-encoded and trimmed, and a Nothing value becomes empty. For
    ''' example, Id=5 and Note=Nothing give "Id=5&amp;Note=".
    ''' </summary>
    Public Shared Function ConvertModelToPostData(Of F)(ByVal poPar As F, Optional ByVal poMapper As Specialized.NameValueCollection = Nothing) As String
        Dim loType As Type = GetType(F)
        Dim loProperties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(loType)
        Dim lcPostData As String = ""

        For Each loProperty As PropertyDescriptor In loProperties
            Dim lcPropertyName As String = loProperty.Name.Trim
            If poMapper IsNot Nothing Then
                Dim lcField As String = poMapper.AllKeys.Where(Function(x) x.Equals(lcPropertyName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
                If lcField IsNot Nothing Then
                    lcPropertyName = poMapper.Item(lcField)
                End If
            End If

            Dim lcPropertyValue As String
            If loProperty.GetValue(poPar) IsNot Nothing Then
                ' ToString uses the current culture, so a Decimal 1.5 may become "1,5" (encoded as
                ' "1%2c5") under a culture that uses a comma as the decimal separator.
                lcPropertyValue = HttpUtility.UrlEncode(loProperty.GetValue(CObj(poPar)).ToString)
            Else
                lcPropertyValue = ""
            End If
            ' Same separator rule as the String overload. Keys are not URL-encoded here either.
            lcPostData += IIf(String.IsNullOrWhiteSpace(lcPostData), "", "&") & lcPropertyName.Trim & "=" & lcPropertyValue.Trim
        Next

        Return lcPostData
    End Function

    ''' <summary>
    ''' Same property walk and mapper rule as ConvertModelToPostData(Of F), but values are kept as
    ''' plain ToString text without URL encoding. The result has the shape that
    ''' BuildFormPost(NameValueCollection, String) takes, and that method HTML-encodes the values
    ''' instead.
    ''' </summary>
    Public Shared Function ConvertModelToNameValue(Of F)(ByVal poPar As F, Optional ByVal poMapper As Specialized.NameValueCollection = Nothing) As Specialized.NameValueCollection
        Dim loType As Type = GetType(F)
        Dim loProperties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(loType)
        Dim loNV As New Specialized.NameValueCollection

        For Each loProperty As PropertyDescriptor In loProperties
            Dim lcPropertyName As String = loProperty.Name.Trim
            If poMapper IsNot Nothing Then
                Dim lcField As String = poMapper.AllKeys.Where(Function(x) x.Equals(lcPropertyName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
                If lcField IsNot Nothing Then
                    lcPropertyName = poMapper.Item(lcField)
                End If
            End If

            ' NameValueCollection compares keys ignoring case by default. If two properties map to
            ' the same outgoing name, even one differing only in case, the later property finds
            ' the existing entry and is skipped rather than added as a second value.
            Dim lcPropertyValue As String = loNV(lcPropertyName)

            If lcPropertyValue Is Nothing Then
                If loProperty.GetValue(poPar) IsNot Nothing Then
                    lcPropertyValue = loProperty.GetValue(CObj(poPar)).ToString
                Else
                    lcPropertyValue = ""
                End If
                loNV.Add(lcPropertyName, lcPropertyValue)
            End If
        Next

        Return loNV
    End Function

    ''' <summary>
    ''' Turns each entry into a hidden input whose name and value are HTML-attribute-encoded, then
    ''' wraps the inputs in an auto-submitting form. For a key that holds several values,
    ''' poPar(lcKey) returns them comma-joined, so they end up in a single input.
    ''' </summary>
    Public Shared Function BuildFormPost(poPar As Specialized.NameValueCollection, pcUrl As String) As String
        ' Loop through the Querystring Collection
        Dim loStringBuilder As New StringBuilder()
        ' Enumerating a NameValueCollection yields its keys, not its values.
        For Each lcKey In poPar
            loStringBuilder.AppendFormat("<input type='hidden' name='{0}' value='{1}' />", HttpUtility.HtmlAttributeEncode(lcKey), HttpUtility.HtmlAttributeEncode(poPar(lcKey)))
        Next

        Return BuildFormPost(loStringBuilder.ToString, pcUrl)
    End Function

    ''' <summary>
    ''' Wraps ready-made input markup in a page whose body onload submits the form named "form" to
    ''' pcUrl by POST. pcPar is inserted without encoding, so any encoding must already be done by
    ''' the caller, as the overload above does.
    ''' </summary>
    Public Shared Function BuildFormPost(pcPar As String, pcUrl As String) As String
        ' Build the Html String
        Dim loStringBuilder As New StringBuilder()
        loStringBuilder.Append("<html>")
        loStringBuilder.AppendFormat("<body onload='document.forms[""form""].submit()'>")
        ' Only the action URL is encoded here.
        loStringBuilder.AppendFormat("<form name='form' action='{0}' method='post'>", HttpUtility.HtmlAttributeEncode(pcUrl))
        loStringBuilder.Append(pcPar)
        loStringBuilder.Append("</form></body></html>")

        Return loStringBuilder.ToString
    End Function

#End Region

#Region "API Request for XML /JSON /FORM Encoded"
    'Sample Code for API Request for XML /JSON /FORM Encoded
    'R_APIRequest = R_APIRequestByClass (String)
    Public Shared Function R_APIRequestBody(ByVal pcWebAPIRootUrl As String,
                                            ByVal pcRequest As String,
                                            Optional ByVal peAPIMethod As E_APIMethod = E_APIMethod.POST_MODE,
                                            Optional ByVal poHeader As List(Of R_NameValue) = Nothing,
                                            Optional pcBody As String = "",
                                            Optional plErrorOnBody As Boolean = False,
                                            Optional poQueryString As Dictionary(Of String, String) = Nothing) As String

        ' Any exception from R_APIRequest, including the one it raises from its own error list, is
        ' added to loError. ThrowExceptionIfErrors runs outside the Try, and on success the raw
        ' Content string is returned.
        Dim loError As New R_Exception
        Dim loRtn As IRestResponse = Nothing
        Dim lcRtn As String = ""

        Try
            ' Arguments are passed to R_APIRequest one-for-one, in its parameter order.
            loRtn = R_APIRequest(pcWebAPIRootUrl, pcRequest, peAPIMethod, poHeader, pcBody, plErrorOnBody, poQueryString)
            lcRtn = loRtn.Content
        Catch ex As Exception
            loError.Add(ex)
        End Try

        loError.ThrowExceptionIfErrors()

        Return lcRtn
    End Function

    'R_APIRequest = R_APIRequestByClass (Object)
    Public Shared Function R_APIRequestObject(Of E)(ByVal pcWebAPIRootUrl As String,
                                                    ByVal pcRequest As String,
                                                    Optional ByVal peAPIMethod As E_APIMethod = E_APIMethod.POST_MODE,
                                                    Optional ByVal poHeader As List(Of R_NameValue) = Nothing,
                                                    Optional pcBody As String = "",
                                                    Optional plErrorOnBody As Boolean = False,
                                                    Optional poQueryString As Dictionary(Of String, String) = Nothing) As E

        Dim loError As New R_Exception
        Dim loRtn As IRestResponse = Nothing
        Dim loResultObject As E = Nothing

        Try
            loRtn = R_APIRequest(pcWebAPIRootUrl, pcRequest, peAPIMethod, poHeader, pcBody, plErrorOnBody, poQueryString)
            ' A Json.NET parse failure on the content is caught and added to loError, the same way
            ' a request failure is.
            loResultObject = JsonConvert.DeserializeObject(Of E)(loRtn.Content)
        Catch ex As Exception
            loError.Add(ex)
        End Try

        loError.ThrowExceptionIfErrors()

        Return loResultObject
    End Function

    'R_APIRequest = R_APIRequestByClass (RestResponse)
    Public Shared Function R_APIRequest(ByVal pcWebAPIRootUrl As String,
                                        ByVal pcRequest As String,
                                        Optional ByVal peAPIMethod As E_APIMethod = E_APIMethod.POST_MODE,
                                        Optional ByVal poHeader As List(Of R_NameValue) = Nothing,
                                        Optional pcBody As String = "",
                                        Optional plErrorOnBody As Boolean = False,
                                        Optional poQueryString As Dictionary(Of String, String) = Nothing) As IRestResponse

        ' Builds and runs one RestSharp request and returns the raw IRestResponse. Execute does
        ' not throw for HTTP or transport failures, so the status checks below decide what goes
        ' into loError. Anything recorded is thrown after the Try.
        Dim loClient As RestClient
        Dim loRequest As RestRequest = Nothing
        Dim loRtn As IRestResponse = Nothing
        Dim loError As New R_Exception
        Dim lcWebAPIRootUrl As String
        Dim loMethod As RestSharp.Method

        Try
            _SetSSL()

            ' The root URL is trimmed, and RestSharp resolves pcRequest as a resource path against
            ' it.
            lcWebAPIRootUrl = pcWebAPIRootUrl.Trim
            loClient = New RestClient(lcWebAPIRootUrl)

            ' An unknown E_APIMethod throws inside the Try, so it also ends up in loError.
            Select Case peAPIMethod
                Case E_APIMethod.GET_MODE
                    loMethod = Method.GET
                Case E_APIMethod.POST_MODE
                    loMethod = Method.POST
                Case E_APIMethod.DELETE_MODE
                    loMethod = Method.DELETE
                Case Else
                    Throw New Exception("API Method not implemented yet")
            End Select

            loRequest = New RestRequest(pcRequest, loMethod)
            ' RequestFormat affects only bodies that RestSharp serializes itself. The body below
            ' is added as a raw string.
            loRequest.RequestFormat = RestSharp.DataFormat.Json

            If poHeader IsNot Nothing Then
                For Each loHeader In poHeader
                    loRequest.AddHeader(loHeader.Name.Trim, loHeader.Value.Trim)
                Next
            End If

            If poQueryString IsNot Nothing Then
                For Each loQuery In poQueryString
                    ' Entries are added as GetOrPost parameters, so RestSharp decides whether they
                    ' go in the URL or in the body depending on the method. R_APIPostMultiPart
                    ' uses AddQueryParameter instead.
                    loRequest.AddParameter(loQuery.Key.Trim, loQuery.Value.Trim, ParameterType.GetOrPost)
                Next
            End If

            If Not String.IsNullOrWhiteSpace(pcBody) Then
                ' For a RequestBody parameter, RestSharp treats the name as the Content-Type, so
                ' the trimmed string is sent as application/json. A blank pcBody adds no body at
                ' all.
                loRequest.AddParameter("application/json", pcBody.Trim, ParameterType.RequestBody)
            End If

            ' The timeout is in milliseconds: 50000 ms is 50 seconds.
            loRequest.Timeout = 50000
            loRtn = loClient.Execute(loRequest)

            ' A transport failure leaves StatusCode at 0, which also falls into this branch.
            If loRtn.StatusCode < 200 OrElse loRtn.StatusCode >= 300 Then
                ' If the body mentions "error", only the body is recorded, and only when
                ' plErrorOnBody is False. With plErrorOnBody True, a response such as a 400 with
                ' {"errors":[...]} is returned to the caller for inspection.
                If loRtn.Content.ToLower.Contains("errors") OrElse loRtn.Content.ToLower.Contains("error") Then
                    If Not plErrorOnBody Then loError.Add("Content", loRtn.Content)
                Else
                    ' Otherwise the status details, any transport exception and any non-blank body
                    ' are all recorded, whatever plErrorOnBody says. For example, a 503 with an
                    ' empty body records only the code and its description.
                    If Not String.IsNullOrWhiteSpace(loRtn.StatusDescription) Then
                        loError.Add(loRtn.StatusCode, loRtn.StatusDescription)
                    Else
                        loError.Add("Error Status", loRtn.StatusCode)
                    End If
                    If loRtn.ErrorException IsNot Nothing Then
                        loError.Add(loRtn.ErrorException)
                    End If
                    If Not String.IsNullOrWhiteSpace(loRtn.Content) Then
                        loError.Add("Content", loRtn.Content)
                    End If
                End If
            End If
        Catch ex As Exception
            loError.Add(ex)
        Finally
            ' Only drops the references.
            If loClient IsNot Nothing Then loClient = Nothing
            If loRequest IsNot Nothing Then loRequest = Nothing
        End Try

        ' Outside the Try, so any recorded failure is thrown to the caller. loRtn is returned only
        ' when nothing was recorded.
        loError.ThrowExceptionIfErrors()

        Return loRtn
    End Function

    Public Shared Function R_APIPostMultiPartBody(ByVal pcWebAPIRootUrl As String,
                                                  ByVal pcRequest As String,
                                                  ByVal poPostParameters As Dictionary(Of String, Object),
                                                  Optional ByVal poHeader As List(Of R_NameValue) = Nothing,
                                                  Optional ByVal poQueryString As Dictionary(Of String, String) = Nothing,
                                                  Optional ByVal plErrorOnBody As Boolean = False) As String

        ' Same wrapper pattern as R_APIRequestBody, but around R_APIPostMultiPart. Here the query
        ' string comes before plErrorOnBody in the parameter list.
        Dim loError As New R_Exception
        Dim loRtn As IRestResponse = Nothing
        Dim lcRtn As String = ""

        Try
            loRtn = R_APIPostMultiPart(pcWebAPIRootUrl, pcRequest, poPostParameters, poHeader, poQueryString, plErrorOnBody)
            lcRtn = loRtn.Content
        Catch ex As Exception
            loError.Add(ex)
        End Try

        loError.ThrowExceptionIfErrors()

        Return lcRtn
    End Function

    Public Shared Function R_APIPostMultiPartObject(Of E)(ByVal pcWebAPIRootUrl As String,
                                                          ByVal pcRequest As String,
                                                          ByVal poPostParameters As Dictionary(Of String, Object),
                                                          Optional ByVal poHeader As List(Of R_NameValue) = Nothing,
                                                          Optional ByVal poQueryString As Dictionary(Of String, String) = Nothing,
                                                          Optional ByVal plErrorOnBody As Boolean = False) As E

        ' Parses the multipart response content into E with Json.NET. A parse failure joins
        ' loError.
        Dim loError As New R_Exception
        Dim loRtn As IRestResponse = Nothing
        Dim loResultObject As E = Nothing

        Try
            loRtn = R_APIPostMultiPart(pcWebAPIRootUrl, pcRequest, poPostParameters, poHeader, poQueryString, plErrorOnBody)
            loResultObject = JsonConvert.DeserializeObject(Of E)(loRtn.Content)
        Catch ex As Exception
            loError.Add(ex)
        End Try

        loError.ThrowExceptionIfErrors()

        Return loResultObject
    End Function

    Public Shared Function R_APIPostMultiPart(ByVal pcWebAPIRootUrl As String,
                                              ByVal pcRequest As String,
                                              ByVal poPostParameters As Dictionary(Of String, Object),
                                              Optional ByVal poHeader As List(Of R_NameValue) = Nothing,
                                              Optional ByVal poQueryString As Dictionary(Of String, String) = Nothing,
                                              Optional ByVal plErrorOnBody As Boolean = False) As IRestResponse
        ' Posts poPostParameters as multipart/form-data, forced even when no file is present, and
        ' returns the IRestResponse. Query entries go through AddQueryParameter, so they always
        ' land in the URL. No raw body string is sent.
        Dim loClient As RestClient
        Dim loRequest As RestRequest = Nothing
        Dim loRtn As IRestResponse = Nothing
        Dim loError As New R_Exception
        Dim lcWebAPIRootUrl As String

        Try
            _SetSSL()

            lcWebAPIRootUrl = pcWebAPIRootUrl.Trim
            loClient = New RestClient(lcWebAPIRootUrl)

            loRequest = New RestRequest(pcRequest, Method.POST)
            loRequest.AlwaysMultipartFormData = True
            loRequest.Timeout = 50000

            If poHeader IsNot Nothing Then
                For Each loHeader In poHeader
                    loRequest.AddHeader(loHeader.Name.Trim, loHeader.Value.Trim)
                Next
            End If

            If poQueryString IsNot Nothing Then
                For Each loQuery In poQueryString
                    loRequest.AddQueryParameter(loQuery.Key.Trim, loQuery.Value.Trim)
                Next
            End If

            ' Each value is handled by its runtime type. A file wrapper becomes a file part, an
            ' array becomes one part per element under the same key, and anything else becomes a
            ' single part. For example, "tags" holding {"a","b"} sends two parts named tags. A
            ' String is not an Array, so it is sent whole. poPostParameters must not be Nothing.
            For Each loPostParameter In poPostParameters
                'Cek tipe object or valuetype
                If TypeOf loPostParameter.Value Is R_MultiPartByteFileParameter Then
                    Dim loByteFileParameter As R_MultiPartByteFileParameter = CType(loPostParameter.Value, R_MultiPartByteFileParameter)
                    ' FileName and ContentType stay Nothing when a shorter constructor was used,
                    ' and they are passed on as they are.
                    loRequest.AddFileBytes(loPostParameter.Key, loByteFileParameter.File, loByteFileParameter.FileName, loByteFileParameter.ContentType)
                ElseIf TypeOf loPostParameter.Value Is Array Then
                    For Each item In CType(loPostParameter.Value, Array)
                        loRequest.AddParameter(loPostParameter.Key, item)
                    Next item
                Else
                    loRequest.AddParameter(loPostParameter.Key, loPostParameter.Value)
                End If

            Next

            loRtn = loClient.Execute(loRequest)

            If loRtn.StatusCode < 200 OrElse loRtn.StatusCode >= 300 Then
                ' With plErrorOnBody True, every non-success response is returned unchanged,
                ' whatever its body says. In R_APIRequest the same flag only covers bodies that
                ' mention "error".
                If plErrorOnBody Then
                    Exit Try
                Else
                    ' When the body mentions an error, only the body is recorded, and Exit Try
                    ' skips the status and exception details below.
                    If loRtn.Content.ToLower.Contains("errors") OrElse loRtn.Content.ToLower.Contains("error") Then
                        If Not plErrorOnBody Then loError.Add("Content", loRtn.Content)
                        Exit Try
                    Else
                        ' Otherwise the status code and description are recorded here, then any
                        ' transport exception and any non-blank body.
                        If Not String.IsNullOrWhiteSpace(loRtn.StatusDescription) Then
                            loError.Add(loRtn.StatusCode, loRtn.StatusDescription)
                        Else
                            loError.Add("Error Status", loRtn.StatusCode)
                        End If
                    End If
                    If loRtn.ErrorException IsNot Nothing Then
                        loError.Add(loRtn.ErrorException)
                    End If
                    If Not String.IsNullOrWhiteSpace(loRtn.Content) Then
                        loError.Add("Content", loRtn.Content)
                    End If
                End If
            End If
        Catch ex As Exception
            loError.Add(ex)
        End Try

        ' There is no Finally here. This check runs after the Try however it was left: normally,
        ' through Exit Try or through the Catch.
        loError.ThrowExceptionIfErrors()

        Return loRtn
    End Function

    ''' <summary>
    ''' Marks a multipart value as a file part. File holds the bytes, while FileName and ContentType
    ''' are optional and stay Nothing unless given. The shorter constructors chain to the
    ''' three-argument one.
    ''' </summary>
    Public Class R_MultiPartByteFileParameter
        Public Property File As Byte()
        Public Property FileName As String
        Public Property ContentType As String

        Public Sub New(ByVal file() As Byte)
            Me.New(file, Nothing)
        End Sub

        Public Sub New(ByVal file() As Byte, ByVal filename As String)
            Me.New(file, filename, Nothing)
        End Sub

        Public Sub New(ByVal file() As Byte, ByVal filename As String, ByVal contenttype As String)
            Me.File = file
            Me.FileName = filename
            Me.ContentType = contenttype
        End Sub
    End Class

#End Region

#Region "Convert Object"

    ''' <summary>
    ''' Creates a T and copies each form entry into a matching public property. The key is renamed
    ''' through poMapper when it matches, then matched to a property name ignoring case, and the
    ''' string is converted with Convert.ChangeType using the current culture. For example,
    ''' "AMOUNT"="12.5" sets a Decimal Amount to 12.5. An entry that fails to map or convert is
    ''' skipped, and the loop moves on.
    ''' </summary>
    Public Shared Function ConvertFormCollectionToModel(Of T)(ByVal poPar As Specialized.NameValueCollection, Optional ByVal poMapper As Specialized.NameValueCollection = Nothing) As T
        ' CreateInstance(Of T) needs a public parameterless constructor. Without one it throws
        ' before the loop, outside any Catch.
        Dim loObject As T = Activator.CreateInstance(Of T)
        Dim laKeys() As String = poPar.AllKeys
        For i = 0 To laKeys.Length - 1
            Dim lcKey As String = laKeys(i)

            Try
                Dim lcPropertyName As String
                Dim lcStrPropName As String

                Try
                    lcPropertyName = lcKey

                    If poMapper IsNot Nothing Then
                        Dim lcField As String = poMapper.AllKeys.Where(Function(x) x.Equals(lcKey, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
                        If lcField IsNot Nothing Then
                            lcPropertyName = poMapper.Item(lcField)
                        End If
                    End If

                    ' Matches against the runtime type's public properties ignoring case, and
                    ' takes the property's real name so that GetProperty below finds it exactly.
                    lcStrPropName = loObject.GetType.GetProperties.Where(Function(x) x.Name.Equals(lcPropertyName, StringComparison.InvariantCultureIgnoreCase)).Select(Function(y) y.Name).FirstOrDefault
                Catch ex As Exception

                End Try

                ' lcStrPropName is Nothing when no property name matches, and the entry is then
                ' skipped.
                If lcStrPropName IsNot Nothing Then
                    Dim loProp As System.Reflection.PropertyInfo = loObject.GetType.GetProperty(lcStrPropName)
                    Dim lvValue As Object = poPar.Item(lcKey)
                    ' ChangeType throws for targets it cannot reach from a String, such as
                    ' Nullable(Of Integer) or Guid, and for an empty string into Integer. The
                    ' outer Catch skips those entries.
                    loProp.SetValue(loObject, Convert.ChangeType(lvValue, loProp.PropertyType), Nothing)
                End If
            Catch ex As Exception

            End Try
        Next

        ' The instance is returned even when no key matched, with every property left at its
        ' constructed value.
        Return loObject
    End Function


#End Region

End Class
End Namespace
