Imports System.Net.Http
Imports System.Web.Http
Imports Newtonsoft.Json.Linq

''' <summary>
''' Produce's API answers as its Web API configuration writes them: a controller's answer through the JSON formatter of
''' WebApiConfig.Register, with the data layer on the SQL Server stand-in (an empty database).
''' </summary>
Public Class WebApiJsonTests

    <Fact>
    Public Sub ProjectSkinIsWrittenByItsPropertyNames()
        ProduceWebRoot.UseServices()
        Dim config As New HttpConfiguration()
        WebApiConfig.Register(config)

        ' Skin is [Serializable]; the answer names its properties as the clients read them.
        Dim answer = New ProjectsController().Skin(Guid.NewGuid())
        Dim json = JObject.Parse(New ObjectContent(Of Talrarix.Model.Apis.SkinContainer)(answer, config.Formatters.JsonFormatter).ReadAsStringAsync().Result)

        Dim names = DirectCast(json("Skin"), JObject).Properties().Select(Function(p) p.Name).ToList()
        Assert.Contains("SiteTitle", names)
        Assert.Contains("PrimaryColor", names)
        Assert.DoesNotContain(names, Function(n) n.Contains("k__BackingField"))
    End Sub

    <Fact>
    Public Sub SpellCheckAnswersTheWordsOfTheTextItChecksOnly()
        ProduceWebRoot.UseServices()
        Dim culture = Threading.Thread.CurrentThread.CurrentUICulture
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("en-US")
        Try
            Dim spellCheck As New SpellCheckHelper()
            spellCheck.CheckWords("I recieve it.")

            Assert.Equal({"teh"}, spellCheck.CheckWords("See teh form.").Keys.ToArray())
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = culture
        End Try
    End Sub
End Class
