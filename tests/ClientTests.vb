Imports BravoVex.API
Imports BravoVex.API.CommonUtility

''' <summary>
''' Property order, Name then Age, fixes the element, JSON and form-field order in the expected
''' strings below.
''' </summary>
Public Class Person
    Public Property Name As String
    Public Property Age As Integer
End Class

Public Class ClientTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test has its own server on a fresh port,
    ''' closed in Dispose.
    ''' </summary>
    Private ReadOnly _Server As New TestServer

    Public Sub Dispose() Implements IDisposable.Dispose
        _Server.Dispose()
    End Sub

    <Fact>
    Public Sub C1_Xml_NoDeclarationNoNamespacesAndBack()
        ' Expects no XML declaration or xmlns attributes, and Nothing to serialize to Nothing.
        Dim lcXml = XMLSerialize(New Person With {.Name = "Ann", .Age = 7})
        Assert.Equal("<Person><Name>Ann</Name><Age>7</Age></Person>", lcXml)
        Assert.Equal(7, XMLDeserialize(Of Person)(lcXml).Age)
        Assert.Null(XMLSerialize(Nothing))
    End Sub

    <Fact>
    Public Sub C2_Json_RoundTrip()
        Dim lcJson = SerializeObject(New Person With {.Name = "Ann", .Age = 7})
        Assert.Equal("{""Name"":""Ann"",""Age"":7}", lcJson)
        Assert.Equal("Ann", DeserializeObject(Of Person)(lcJson).Name)
    End Sub

    <Fact>
    Public Sub C3_GetDataFromPOSTRequest_PostsFormFieldsWithHeadersAndQuery()
        _Server.ReplyBody = "done"
        ' The JSON body is sent as url-encoded form fields, not as JSON: the space becomes + and &
        ' becomes %26; query values are encoded the same way, and the header passes through as
        ' given.
        Dim lcReply = GetDataFromPOSTRequest(_Server.Url + "api/p", "{""a"":""1 2"",""b"":""x&y""}",
                                             poHeader:=New Dictionary(Of String, String) From {{"X-Key", "k1"}},
                                             poQueryString:=New Dictionary(Of String, String) From {{"q", "a b"}})
        Assert.Equal("done", lcReply)
        Assert.Equal("POST", _Server.Method)
        Assert.Equal("/api/p?q=a+b", _Server.PathAndQuery)
        Assert.Equal("k1", _Server.Headers("X-Key"))
        Assert.Equal("application/x-www-form-urlencoded", _Server.ContentType)
        Assert.Equal("a=1+2&b=x%26y", _Server.Body)
    End Sub

    ''' <summary>
    ''' JSON and TXT request types send the body unchanged, each with its own content type.
    ''' </summary>
    <Theory>
    <InlineData(eRequestType.JSON, "application/json", "{""a"":""1""}")>
    <InlineData(eRequestType.TXT, "text/plain", "{""a"":""1""}")>
    Public Sub GetDataFromPOSTRequest_JsonAndText(peType As eRequestType, pcContentType As String, pcBody As String)
        GetDataFromPOSTRequest(_Server.Url, pcBody, peType)
        Assert.Equal(pcContentType, _Server.ContentType)
        Assert.Equal(pcBody, _Server.Body)
    End Sub

    <Fact>
    Public Sub C4_GetObjectFromPOSTRequest_XmlReplyIntoModelAndLogged()
        ' Configures log4net with the memory appender before the call, so the API logger's events
        ' are kept.
        ApiLog.Start()
        _Server.ReplyBody = "<root><row><Name>Bob</Name><Age>42</Age></row></root>"
        ' The mapper renames Name to full_name in the posted form while unmapped Age keeps its
        ' name; with no response type given, the XML reply's row children fill the returned
        ' Person, and the log entry carries the provider.
        Dim loPerson = GetObjectFromPOSTRequest(Of Person, Person)(_Server.Url, New Person With {.Name = "Ann", .Age = 7},
            poMapper:=New Specialized.NameValueCollection From {{"Name", "full_name"}}, pcAPIProvider:="Prov", pcAPIFunction:="C4xml")
        Assert.Equal("full_name=Ann&Age=7", _Server.Body)
        Assert.Equal("Bob", loPerson.Name)
        Assert.Equal(42, loPerson.Age)
        Assert.Equal("Prov", ApiLog.Entry("C4xml").LookupProperty("API_Provider"))
    End Sub

    <Fact>
    Public Sub GetObjectFromPOSTRequest_JsonAndTextReplies()
        _Server.ReplyBody = "{""Name"":""Bob"",""Age"":42}"
        ' A JSON request serializes the whole model, so the unset Age goes as 0.
        Dim loPerson = GetObjectFromPOSTRequest(Of Person, Person)(_Server.Url, New Person With {.Name = "Ann"}, eResponseType.JSON, eRequestType.JSON)
        Assert.Equal("application/json", _Server.ContentType)
        Assert.Equal("{""Name"":""Ann"",""Age"":0}", _Server.Body)
        Assert.Equal(42, loPerson.Age)

        _Server.ReplyBody = "plain reply"
        ' String types with TXT pass the reply text through unchanged.
        Assert.Equal("plain reply", GetObjectFromPOSTRequest(Of String, String)(_Server.Url, "hello", eResponseType.TXT, eRequestType.TXT))
        Assert.Equal("hello", _Server.Body)
    End Sub

    <Fact>
    Public Sub PostHelpers_ErrorReplyThrowsWithBodyAndIsLogged()
        ApiLog.Start()
        ' On status 400 both POST helpers throw a plain Exception whose message is the reply body,
        ' and log under their API function name, GetDataFromPOSTRequest's body at Error level.
        _Server.ReplyStatus = 400
        _Server.ReplyBody = "bad input"
        Dim loEx = Assert.Throws(Of Exception)(Function() GetDataFromPOSTRequest(_Server.Url, "{}", pcAPIProvider:="Prov", pcAPIFunction:="C3err"))
        Assert.Equal("bad input", loEx.Message)
        Assert.Equal("bad input", ApiLog.Entry("C3err").RenderedMessage)
        Assert.Equal(log4net.Core.Level.Error, ApiLog.Entry("C3err").Level)

        loEx = Assert.Throws(Of Exception)(Function() GetObjectFromPOSTRequest(Of Person, Person)(_Server.Url, New Person, pcAPIProvider:="Prov", pcAPIFunction:="C4err"))
        Assert.Equal("bad input", loEx.Message)
        Assert.Equal("Prov", ApiLog.Entry("C4err").LookupProperty("API_Provider"))
    End Sub

    <Fact>
    Public Sub C5_FormHelpers()
        ' The mapper key is lower-case yet maps Name, since NameValueCollection compares keys
        ' ignoring case; a JSON string or a model gives the same fields, and JSON null becomes an
        ' empty value.
        Dim loMapper As New Specialized.NameValueCollection From {{"name", "full_name"}}
        Assert.Equal("full_name=A+B&Age=3", ConvertModelToPostData("{""Name"":""A B"",""Age"":""3""}", loMapper))
        Assert.Equal("full_name=&Age=3", ConvertModelToPostData("{""Name"":null,""Age"":""3""}", loMapper))
        Assert.Equal("full_name=A+B&Age=3", ConvertModelToPostData(New Person With {.Name = "A B", .Age = 3}, loMapper))

        Dim loNV = ConvertModelToNameValue(New Person With {.Name = "A B", .Age = 3}, loMapper)
        Assert.Equal("A B", loNV("full_name"))
        ' An auto-submitting form with one hidden input per pair, in the collection's order.
        Assert.Equal("<html><body onload='document.forms[""form""].submit()'><form name='form' action='http://x/pay' method='post'>" +
                     "<input type='hidden' name='full_name' value='A B' /><input type='hidden' name='Age' value='3' /></form></body></html>",
                     BuildFormPost(loNV, "http://x/pay"))
        ' Action and values are HTML-encoded: & as &amp;, the apostrophe as &#39; and < as &lt;,
        ' while > stays as is.
        Assert.Contains("action='http://x/pay?a=1&amp;b=2' method='post'><input type='hidden' name='note' value='O&#39;Neil &lt;b>' />",
                        BuildFormPost(New Specialized.NameValueCollection From {{"note", "O'Neil <b>"}}, "http://x/pay?a=1&b=2"))

        ' Here the mapper runs the other way, from form name to property; unmapped age still finds
        ' Age by a case-insensitive match, and the text 12 is converted to Integer.
        Dim loPerson = ConvertFormCollectionToModel(Of Person)(New Specialized.NameValueCollection From {{"full_name", "Cy"}, {"age", "12"}},
                                                               New Specialized.NameValueCollection From {{"full_name", "Name"}})
        Assert.Equal("Cy", loPerson.Name)
        Assert.Equal(12, loPerson.Age)
    End Sub

    <Fact>
    Public Sub C6_APIRequest_GetPostDeleteWithHeadersAndQuery()
        Dim loHeader As New List(Of R_NameValue) From {New R_NameValue With {.Name = "X-Key", .Value = "k1"}}
        Dim loQuery As New Dictionary(Of String, String) From {{"q", "1"}}
        _Server.ReplyBody = "{""Name"":""Bob"",""Age"":42}"

        ' GET returns the raw body; query values and R_NameValue headers go on the request.
        Assert.Equal(_Server.ReplyBody, R_APIRequestBody(_Server.Url, "api/items", E_APIMethod.GET_MODE, loHeader, poQueryString:=loQuery))
        Assert.Equal("GET /api/items?q=1 k1", $"{_Server.Method} {_Server.PathAndQuery} {_Server.Headers("X-Key")}")

        ' POST sends the JSON string as is with application/json and deserializes the reply.
        Assert.Equal(42, R_APIRequestObject(Of Person)(_Server.Url, "api/items", E_APIMethod.POST_MODE, loHeader, "{""Name"":""Ann""}").Age)
        Assert.Equal("POST /api/items k1", $"{_Server.Method} {_Server.PathAndQuery} {_Server.Headers("X-Key")}")
        Assert.Equal("application/json", _Server.ContentType)
        Assert.Equal("{""Name"":""Ann""}", _Server.Body)

        ' R_APIRequest returns the response itself, whose status the caller reads.
        Assert.Equal(Net.HttpStatusCode.OK, R_APIRequest(_Server.Url, "api/items/7", E_APIMethod.DELETE_MODE, loHeader, poQueryString:=loQuery).StatusCode)
        Assert.Equal("DELETE /api/items/7?q=1 k1", $"{_Server.Method} {_Server.PathAndQuery} {_Server.Headers("X-Key")}")
    End Sub

    <Fact>
    Public Sub APIRequest_NonOkReplies()
        _Server.ReplyStatus = 400
        _Server.ReplyBody = "{""Errors"":[{""Code"":""E1""}]}"
        ' A non-OK reply throws R_Exception with one entry whose description is the raw body;
        ' plErrorOnBody:=True instead returns the response, so the caller reads the error body.
        Dim loEx = Assert.Throws(Of R_Exception)(Function() R_APIRequest(_Server.Url, "api/x"))
        Assert.Equal(_Server.ReplyBody, loEx.ErrorList.Single().ErrDescp)
        Assert.Equal(_Server.ReplyBody, R_APIRequest(_Server.Url, "api/x", plErrorOnBody:=True).Content)

        _Server.ReplyStatus = 404
        _Server.ReplyBody = ""
        ' With an empty body the status number, here 404, becomes the error code.
        loEx = Assert.Throws(Of R_Exception)(Function() R_APIRequestBody(_Server.Url, "api/x"))
        Assert.Equal("404", loEx.ErrorList.First().ErrNo)

        _Server.ReplyStatus = 201
        _Server.ReplyBody = "{""Id"":7}"
        ' 201 counts as success, so the body is returned.
        Assert.Equal(_Server.ReplyBody, R_APIRequestBody(_Server.Url, "api/x", E_APIMethod.POST_MODE))
    End Sub

    <Fact>
    Public Sub C7_MultiPart_FieldsArraysAndFile()
        _Server.ReplyBody = "{""Name"":""Bob"",""Age"":42}"
        ' A string gives one part, a string array one part per element under the same name, and
        ' R_MultiPartByteFileParameter a file part with its filename and content type.
        Dim loParameters As New Dictionary(Of String, Object) From {
            {"title", "report"}, {"tag", New String() {"t1", "t2"}},
            {"doc", New R_MultiPartByteFileParameter(Text.Encoding.UTF8.GetBytes("file text"), "a.txt", "text/plain")}}
        Assert.Equal(42, R_APIPostMultiPartObject(Of Person)(_Server.Url, "api/upload", loParameters,
            New List(Of R_NameValue) From {New R_NameValue With {.Name = "X-Key", .Value = "k1"}}).Age)
        Assert.StartsWith("multipart/form-data", _Server.ContentType)
        Assert.Equal("k1", _Server.Headers("X-Key"))
        Assert.Matches("name=""title""\s+report\s", _Server.Body)
        Assert.Matches("name=""tag""\s+t1\s[\s\S]*name=""tag""\s+t2\s", _Server.Body)
        Assert.Matches("name=""doc""; filename=""a.txt""\s+Content-Type: text/plain\s+file text\s", _Server.Body)
        Assert.Equal(_Server.ReplyBody, R_APIPostMultiPartBody(_Server.Url, "api/upload", New Dictionary(Of String, Object) From {{"a", "1"}}, poQueryString:=New Dictionary(Of String, String) From {{"q", "a b&c"}}))
        ' Multipart query values are escaped with %20 for a space, unlike the + the form POST
        ' helper uses.
        Assert.Equal("/api/upload?q=a%20b%26c", _Server.PathAndQuery)
        ' With a base of just api the call throws R_Exception instead of sending.
        Assert.Throws(Of R_Exception)(Function() R_APIPostMultiPart("api", "upload", loParameters))
    End Sub
End Class
