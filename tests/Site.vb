Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' Starts the application the README's way (bash start.sh) once for all tests, and stops it after.
''' </summary>
Public Class AppFixture
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot()
    Public Const BaseUrl As String = "http://127.0.0.1:8090/"
    Const DbConnection As String = "Data Source=127.0.0.1,14330;Initial Catalog=WGRData;User ID=sa;Password=standin;Encrypt=False"

    Public Sub New()
        Dim start As Process = Process.Start(New ProcessStartInfo("bash", "start.sh") With {.WorkingDirectory = Root, .UseShellExecute = False})
        start.WaitForExit()
        If start.ExitCode <> 0 Then Throw New Exception("start.sh failed")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start(New ProcessStartInfo("bash", "start.sh stop") With {.WorkingDirectory = Root, .UseShellExecute = False}).WaitForExit()
    End Sub

    Private Shared Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(dir, "start.sh"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        End While
        Return dir
    End Function

    ''' <summary>Runs each statement on the stand-in; values go as @p0, @p1 ...</summary>
    Public Shared Sub Sql(ByVal statement As String, ParamArray values() As Object)
        Using cn As New SqlConnection(DbConnection)
            cn.Open()
            Dim cmd As New SqlCommand(statement, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Function Scalar(ByVal statement As String) As Object
        Using cn As New SqlConnection(DbConnection)
            cn.Open()
            Return New SqlCommand(statement, cn).ExecuteScalar()
        End Using
    End Function

    Public Shared Sub ClearTables()
        For Each table As String In {"Nodesettings", "LastReadings", "Readings_EngValue", "WTRUPSLastReadings", "SMSRecipients"}
            Sql("DELETE FROM " & table)
        Next
    End Sub

    Public Shared Function LogText(ByVal logName As String) As String
        Dim file As String = Path.Combine(Root, "site", "App_Data", "Logs", logName & ".log")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function
End Class

<CollectionDefinition("app")>
Public Class AppCollection
    Implements ICollectionFixture(Of AppFixture)
End Class

''' <summary>
''' A browser's part in a Web Forms exchange: keeps cookies and posts a page's form back with its
''' hidden fields, the values of its inputs and the clicked button.
''' </summary>
Public Class Browser
    Private ReadOnly Client As HttpClient
    Public Html As String
    Public Status As HttpStatusCode
    Public Url As Uri
    Public Response As HttpResponseMessage

    Public Sub New()
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri(AppFixture.BaseUrl)}
    End Sub

    Public Function [Get](ByVal page As String) As String
        Return Keep(Client.GetAsync(page).Result)
    End Function

    ''' <summary>Posts the current page's form; fields override or add values, Nothing removes one.</summary>
    Public Function Post(ByVal fields As Dictionary(Of String, String)) As String
        Dim form As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim type As String = Attr(input.Value, "type"), name As String = Attr(input.Value, "name")
            If name Is Nothing OrElse type = "submit" OrElse input.Value.Contains("disabled=") Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not input.Value.Contains("checked=") Then Continue For
            form(name) = If(Attr(input.Value, "value"), If(type = "checkbox", "on", ""))
        Next
        For Each sel As Match In Regex.Matches(Html, "<select\b[^>]*name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            For Each opt As Match In Regex.Matches(sel.Groups(2).Value, "<option\b[^>]*selected[^>]*>")
                form(sel.Groups(1).Value) = Attr(opt.Value, "value")
            Next
        Next
        For Each field In fields
            If field.Value Is Nothing Then form.Remove(field.Key) Else form(field.Key) = field.Value
        Next
        Dim action As String = WebUtility.HtmlDecode(Regex.Match(Html, "<form\b[^>]*action=""([^""]*)""").Groups(1).Value)
        Return Keep(Client.PostAsync(New Uri(Url, action), New FormUrlEncodedContent(form)).Result)
    End Function

    ''' <summary>Clicks a submit button of the current page, with the given field values.</summary>
    Public Function Click(ByVal button As String, ParamArray nameValues() As String) As String
        Dim fields As New Dictionary(Of String, String) From {{button, "x"}}
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            fields(nameValues(i)) = nameValues(i + 1)
        Next
        Return Post(fields)
    End Function

    Private Function Keep(ByVal r As HttpResponseMessage) As String
        Response = r
        Status = r.StatusCode
        Url = r.RequestMessage.RequestUri
        Html = r.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    Public Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Dim m As Match = Regex.Match(tag, "\b" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>The text of the element whose id ends with the given id.</summary>
    Public Function Text(ByVal id As String) As String
        Dim m As Match = Regex.Match(Html, "id=""[^""]*" & id & """[^>]*>([^<]*)<")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>The input tag whose id ends with the given id, or "" where there is none.</summary>
    Public Function Input(ByVal id As String) As String
        Return Regex.Match(Html, "<input\b[^>]*id=""[^""]*" & id & """[^>]*>").Value
    End Function

    ''' <summary>The value attribute of the input whose id ends with the given id.</summary>
    Public Function Value(ByVal id As String) As String
        Dim tag As String = Input(id)
        Return If(tag = "", Nothing, If(Attr(tag, "value"), ""))
    End Function
End Class
