Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests' way into the running program that test.sh started: its databases, loaded here with
''' each test's own data, and its pages over HTTP.
''' </summary>
Public Module Site
    Public ReadOnly BaseUrl As String = ConfigurationManager.AppSettings("BaseUrl")

    ''' <summary>Runs one statement with @p0, @p1, ... as its values.</summary>
    Public Sub Sql(ByVal Database As String, ByVal Text As String, ParamArray Values As Object())
        Using conn As New SqlConnection(ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString.Replace("WGRData", Database))
            conn.Open()
            Using cmd As New SqlCommand(Text, conn)
                For i As Integer = 0 To Values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, Values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub Reset()
        For Each Database As String In {"WGRData", "TALVITRAData"}
            For Each Table As String In {"Nodesettings", "Readings", "Readings_EngValue", "WTRReadings", "WTRReadings_EngValue"}
                Sql(Database, "DELETE FROM " & Table)
            Next
        Next
    End Sub

    Public Sub Node(ByVal Database As String, ByVal NodeID As Integer, ByVal DeviceID As Integer, ByVal Description As String, _
                    Optional ByVal Precision As Integer = 1, Optional ByVal Detail As String = "ANALOG", Optional ByVal Config As String = "", _
                    Optional ByVal Lcl As Integer = 0, Optional ByVal Ucl As Integer = 0, Optional ByVal Failed As Integer = 0)
        Sql(Database, "INSERT INTO Nodesettings VALUES (@p0, @p1, @p2, 'A', @p3, @p4, @p5, 0, 20, @p6, @p7, @p8)", _
            NodeID, DeviceID, Description, Precision, Detail, Config, Lcl, Ucl, Failed)
    End Sub

    ''' <summary>A row of WTRReadings or WTRReadings_EngValue: Reading1 to Reading5.</summary>
    Public Sub Reading(ByVal Database As String, ByVal Table As String, ByVal NodeID As Integer, ByVal Time As DateTime, ParamArray R As Double())
        Sql(Database, "INSERT INTO " & Table & " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", NodeID, Time, R(0), R(1), R(2), R(3), R(4))
    End Sub
End Module

''' <summary>A page as a browser holds it: its address and HTML, and its form to post back.</summary>
Public Class Page
    Public ReadOnly Url As String
    Public ReadOnly Html As String

    Public Sub New(ByVal Url As String, ByVal Html As String)
        Me.Url = Url
        Me.Html = Html
        Assert.DoesNotContain("exceptionMessage", Html)
    End Sub

    Public Shared Function Open(ByVal Path As String) As Page
        Using Client As New WebClient
            Return New Page(BaseUrl & Path, Client.DownloadString(BaseUrl & Path))
        End Using
    End Function

    Private Shared Function Attribute(ByVal Tag As String, ByVal Name As String) As String
        Dim Found As Match = Regex.Match(Tag, "\b" & Name & "=""([^""]*)""")
        Return If(Found.Success, WebUtility.HtmlDecode(Found.Groups(1).Value), Nothing)
    End Function

    ''' <summary>
    ''' Posts the form as a browser does (hidden and text fields, checked boxes, chosen options),
    ''' with the name/value pairs given on top: the clicked control among them.
    ''' </summary>
    Public Function Post(ParamArray Pairs As String()) As Page
        Return PostTo(Url, Pairs)
    End Function

    Public Function PostTo(ByVal Target As String, ParamArray Pairs As String()) As Page
        Dim Form As New NameValueCollection
        For Each Input As Match In Regex.Matches(Html, "<input [^>]*>")
            Dim Name As String = Attribute(Input.Value, "name"), Type As String = Attribute(Input.Value, "type")
            If Name Is Nothing OrElse Input.Value.Contains("disabled=") Then Continue For
            If Type = "hidden" OrElse Type = "text" Then Form(Name) = If(Attribute(Input.Value, "value"), "")
            If Type = "checkbox" AndAlso Input.Value.Contains("checked=") Then Form(Name) = "on"
        Next
        For Each List As Match In Regex.Matches(Html, "<select name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim Chosen As Match = Regex.Match(List.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""|<option value=""([^""]*)""")
            If Chosen.Success Then Form(List.Groups(1).Value) = WebUtility.HtmlDecode(Chosen.Groups(1).Value & Chosen.Groups(2).Value)
        Next
        For i As Integer = 0 To Pairs.Length - 1 Step 2
            Form(Pairs(i)) = Pairs(i + 1)
        Next
        Using Client As New WebClient
            Return New Page(Target, Encoding.UTF8.GetString(Client.UploadValues(Target, Form)))
        End Using
    End Function

    ''' <summary>The text of the element with this id, such as a label.</summary>
    Public Function Text(ByVal Id As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(Html, "id=""" & Id & """[^>]*>([^<]*)<").Groups(1).Value)
    End Function

    Public Function Attr(ByVal Id As String, ByVal Name As String) As String
        Return Attribute(Regex.Match(Html, "<[^>]* id=""" & Id & """[^>]*>").Value, Name)
    End Function

    Public Function Options(ByVal Id As String) As String()
        Dim List As String = Regex.Match(Html, "<select name=""" & Id & """.*?</select>", RegexOptions.Singleline).Value
        Return Regex.Matches(List, "value=""([^""]*)""").Cast(Of Match)().Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToArray()
    End Function

    ''' <summary>The leftmost pixel of this colour in the chart's picture, so a marker's and not its legend's.</summary>
    Public Function Pixel(ByVal Chart As String, ByVal Colour As Color) As Point
        Dim Png As String = Regex.Match(Html, "name=""" & Chart & """[^>]*base64,([^""]*)").Groups(1).Value
        Using Picture As New Bitmap(New MemoryStream(Convert.FromBase64String(Png)))
            For x As Integer = 0 To Picture.Width - 1
                For y As Integer = 0 To Picture.Height - 1
                    If Picture.GetPixel(x, y).ToArgb() = Colour.ToArgb() Then Return New Point(x, y)
                Next
            Next
        End Using
        Return Nothing
    End Function

    ''' <summary>The grid row whose first cell holds this text.</summary>
    Public Function Row(ByVal FirstCell As String) As String
        Return Regex.Match(Html, "<tr[^>]*>\s*<td>" & FirstCell & "</td>.*?</tr>", RegexOptions.Singleline).Value
    End Function
End Class
