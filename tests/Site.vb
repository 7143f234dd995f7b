Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySqlConnector

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

' A page served by the site started with scripts/start, and the form a browser would post back.
Public Class WebPage
    ''' <summary>
    ''' One client serves all pages; redirects are not followed so tests can see 302 responses, and
    ''' header values are read as UTF-8 so Chinese Location text survives.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient(New SocketsHttpHandler With {
        .AllowAutoRedirect = False,
        .ResponseHeaderEncodingSelector = Function(name, request) Encoding.UTF8
    }) With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}

    Public ReadOnly Url As String
    Public ReadOnly Response As HttpResponseMessage
    Public ReadOnly Html As String
    ''' <summary>
    ''' Form values as a browser would post them: hidden and text inputs, ticked check boxes, and
    ''' the chosen option of each select.
    ''' </summary>
    Public ReadOnly Fields As New Dictionary(Of String, String)

    Private Sub New(ByVal url As String, ByVal response As HttpResponseMessage)
        Me.Url = url
        Me.Response = response
        Html = response.Content.ReadAsStringAsync().Result
        ' Inputs of any other type are not collected, and the type must be written in double
        ' quotes to be recognised.
        For Each input As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim name = Attribute(input.Value, "name")
            Select Case Attribute(input.Value, "type")
                Case "hidden", "text"
                    Fields(name) = Attribute(input.Value, "value")
                Case "checkbox"
                    ' An unticked box gets no key at all, as a browser leaves it out; Checked and
                    ' the tests rely on this.
                    If input.Value.Contains("checked=") Then Fields(name) = "on"
            End Select
        Next
        For Each sel As Match In Regex.Matches(Html, "<select[^>]*name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim options = Regex.Matches(sel.Groups(2).Value, "<option[^>]*>")
            ' Like a browser, the first option counts when none is marked selected; a select with
            ' no options adds no key.
            Dim chosen = options.FirstOrDefault(Function(o) o.Value.Contains("selected="))
            If chosen Is Nothing Then chosen = options.FirstOrDefault()
            If chosen IsNot Nothing Then Fields(sel.Groups(1).Value) = Attribute(chosen.Value, "value")
        Next
    End Sub

    Private Shared Function Attribute(ByVal tag As String, ByVal name As String) As String
        ' The attribute must follow whitespace and use double quotes; value="a&amp;b" gives "a&b",
        ' and a missing attribute gives "".
        Dim found = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(found.Success, WebUtility.HtmlDecode(found.Groups(1).Value), "")
    End Function

    Public Shared Function Open(ByVal url As String) As WebPage
        Return New WebPage(url, Client.GetAsync(url).Result)
    End Function

    ' Posts the form back as a click on the ImageButton named button.
    Public Function Click(ByVal button As String) As WebPage
        ' Posting a copy leaves this page's Fields as they are, so the same page can be clicked
        ' again.
        Dim form As New Dictionary(Of String, String)(Fields)
        ' The .x and .y coordinates are how an image button click is posted back.
        form(button & ".x") = "5"
        form(button & ".y") = "5"
        Return New WebPage(Url, Client.PostAsync(Url, New FormUrlEncodedContent(form)).Result)
    End Function

    ' The alerts that the page registered as startup script.
    Public Function Alerts() As List(Of String)
        ' Only alerts with a double-quoted message that holds no inner quote are found.
        Return Regex.Matches(Html, "alert\(""([^""]*)""\)").Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    ' Each row of DataGrid_Man as its user id, user name and group name.
    Public Function Rows() As List(Of String)
        ' A row counts only if its first cell is a number and the name and group cells hold no
        ' markup.
        Return Regex.Matches(Html, "<tr>\s*<td>(\d+)</td><td>([^<]*)</td><td>([^<]*)</td>").
            Select(Function(m) m.Groups(1).Value & " " & m.Groups(2).Value & " " & m.Groups(3).Value).ToList()
    End Function

    ' The form name of the check box in column (such as CheckBox_Attend) of the grid row for userid.
    Public Function Box(ByVal userid As String, ByVal column As String) As String
        ' The lazy match takes the first check box of that column after the user's id cell; with
        ' no match the result is "".
        Return Regex.Match(Html, "<td>" & userid & "</td>.*?name=""([^""]*\$" & column & ")""", RegexOptions.Singleline).Groups(1).Value
    End Function

    Public Function Checked(ByVal userid As String, ByVal column As String) As Boolean
        ' This reads Fields, not the served HTML, so it also reflects Tick.
        Return Fields.ContainsKey(Box(userid, column))
    End Function

    Public Sub Tick(ByVal userid As String, ByVal column As String)
        Fields(Box(userid, column)) = "on"
    End Sub
End Class

' The database the site writes, as web.config names it.
Public Module Db
    Public Function Row(ByVal sql As String, ByVal ParamArray values() As Object) As Dictionary(Of String, String)
        ' Each call opens and closes its own connection.
        Using connection As New MySqlConnection("Server=127.0.0.1;Database=rtxmeeting;Uid=rtxmeeting;Pwd=rtxmeeting")
            connection.Open()
            Using command As New MySqlCommand(sql, connection)
                For i = 0 To values.Length - 1
                    ' Values are bound to @p0, @p1 and so on by position.
                    command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Using reader = command.ExecuteReader()
                    ' Statements that return no rows, such as insert or rename, also end here with
                    ' Nothing.
                    If Not reader.Read() Then Return Nothing
                    ' Every column becomes an invariant-culture string keyed by column name;
                    ' Convert.ToString gives "" for DBNull.
                    Return Enumerable.Range(0, reader.FieldCount).ToDictionary(Function(i) reader.GetName(i), Function(i) Convert.ToString(reader(i), Globalization.CultureInfo.InvariantCulture))
                End Using
            End Using
        End Using
    End Function

    Public Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As String
        Dim found = Row(sql, values)
        ' The value of the first column of the first row, or Nothing when there is no row.
        Return If(found Is Nothing, Nothing, found.Values.First())
    End Function
End Module
