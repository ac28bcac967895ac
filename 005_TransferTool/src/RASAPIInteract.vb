''' <summary>
''' Wraps a JSON web API. The nested classes mirror the JSON shapes it returns. Each RASAPIInteract
''' method creates its own Transport, builds a URL, sends it with loginPOST or httpGET, and
''' deserializes the text reply with Newtonsoft.Json. APILogin returns a token that the two
''' client-list calls pass to httpGET. The flag and date calls pass an empty token instead. No state
''' is shared between calls.
''' </summary>
Public Class RASAPIData
    Public Class loginDta
        Public Property tokenString As String
    End Class

    Public Class clientData
        Public Property id As String
        Public Property companyName As String
        Public Property firmID As Integer
        Public Property password As String
        Public Property rsyncEnabled As Integer

    End Class

    Public Class ClientList
        Public Property clients As List(Of clientData)
    End Class
End Class
Public Class RASAPIInteract
    Public Function APILogin(ByVal strUsername As String, strPassword As String) As RASAPIData.loginDta
        Dim tx As New Transport

        Dim url As String = "https://api.example/app/api/auth/login"

        Dim postData As String

        Dim loginData As RASAPIData.loginDta

        ' The anonymous type takes its member names from the variables, so the JSON keys are
        ' strUsername and strPassword, e.g. {"strUsername":"a","strPassword":"b"}.
        postData = Newtonsoft.Json.JsonConvert.SerializeObject(New With {strUsername, strPassword})

        Dim response As String = tx.loginPOST(url, postData)

        ' Only tokenString is mapped; if the reply lacks that key, the property stays Nothing.
        loginData = Newtonsoft.Json.JsonConvert.DeserializeObject(Of RASAPIData.loginDta)(response)

        Return loginData
    End Function
    Public Function ClientRetrieves(ByVal strToken As String) As List(Of RASAPIData.clientData)
        Dim tx As New Transport

        Dim url As String = "https://api.example/app/api/toolflags/retrieves"

        Dim clientString As String = tx.httpGET(url, strToken)

        Dim listClients As New List(Of RASAPIData.clientData)

        ' The reply must be a JSON array of client objects; the deserialized list replaces the
        ' empty one created above.
        listClients = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of RASAPIData.clientData))(clientString)

        Return listClients
    End Function
    Public Function ClientSends(ByVal strToken As String) As List(Of RASAPIData.clientData)
        Dim tx As New Transport

        Dim url As String = "https://api.example/app/api/toolflags/sends"

        Dim clientString As String = tx.httpGET(url, strToken)

        Dim listClients As New List(Of RASAPIData.clientData)

        ' Same parsing as ClientRetrieves, but against the sends endpoint.
        listClients = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of RASAPIData.clientData))(clientString)

        Return listClients
    End Function
    Public Function GetFlag(ByVal flagName As String, ByVal clientID As String) As Integer
        Dim tx As New Transport
        Dim retValue As Integer
        ' With string operands, + concatenates like &, so flag X and client 7 give
        ' .../GetFlag/X/7.
        Dim url As String = "https://api.example/app/api/ToolFlags/GetFlag/" & flagName & "/" + clientID

        Dim flagString As String = tx.httpGET(url, "")

        ' The reply body must be a bare JSON integer such as 1.
        retValue = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Integer)(flagString)

        Return retValue
    End Function
    Public Sub SetFlag(ByVal flagName As String, ByVal clientID As String, SetTo As Integer)
        Dim tx As New Transport

        ' SetTo is turned into text by &, so SetFlag("X","7",1) requests .../SetFlag/X/7/1 with a
        ' GET; the reply text is not parsed.
        Dim url As String = "https://api.example/app/api/ToolFlags/SetFlag/" & flagName & "/" + clientID & "/" & SetTo

        Dim flagString As String = tx.httpGET(url, "")

    End Sub

    Public Function LastDateTimeofDirection(flagName As String, clientID As String) As Date
        Dim tx As New Transport
        Dim retValue As DateTime
        ' Uses a different host, and the path puts clientID before flagName, the reverse of
        ' GetFlag's order.
        Dim url As String = "https://mgmtapi.example/mgmtAPI/api/DB/Transfers/LastDateTimeofDirection/" & clientID & "/" & flagName

        Dim flagString As String = tx.httpGET(url, "")

        ' The reply must be a JSON date value.
        retValue = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DateTime)(flagString)

        Return retValue
    End Function
End Class
