''' <summary>The client's cookie store as a caller meets it.</summary>
Public Class CookieStoreTests
    <Fact>
    Public Sub GetCookieStringSendsACookieOnlyToItsDomainAndItsSubdomains()
        Dim client As New HttpTcpClient
        ' A cookie stored under the domain .example.com sits beside one added by AddCookie with no
        ' domain, and the asserts expect the second to reach every host.
        client.ReadAllCookie.Add("site", New Cookie("site", "1", "/", ".example.com"))
        client.AddCookie("any", "2")
        Assert.Equal("site=1; any=2", client.GetCookieString("www.example.com"))
        Assert.Equal("site=1; any=2", client.GetCookieString("EXAMPLE.com"))
        ' Matching is on the domain at a dot boundary and ignores case, so badexample.com, though
        ' it ends in example.com, gets only any=2.
        Assert.Equal("any=2", client.GetCookieString("badexample.com"))
        Assert.Equal("any=2", client.GetCookieString("other.org"))
    End Sub

    <Fact>
    Public Sub SaveOneCookieIgnoresDeletedValuesAndAttributeNames()
        Dim client As New HttpTcpClient
        ' A later value of "deleted" must not overwrite sid, and names such as Path and expires
        ' must not be stored as cookies, so only sid=abc remains.
        client.SaveOneCookie("sid", "abc", "/")
        client.SaveOneCookie("sid", "deleted", "/")
        client.SaveOneCookie("Path", "/", "/")
        client.SaveOneCookie("expires", "Thu, 01 Jan 1970", "/")
        Assert.Equal("sid=abc", client.GetCookieString("host"))
        ' A new real value does replace sid, and a second AddCookie under one name keeps only the
        ' latest value.
        client.SaveOneCookie("sid", "xyz", "/")
        client.AddCookie("lang", "en")
        client.AddCookie("lang", "de")
        Assert.Equal("sid=xyz; lang=de", client.GetCookieString("host"))
        client.ClearCookies()
        Assert.Equal("", client.GetCookieString("host"))
    End Sub

    <Fact>
    Public Sub AddHttpTaskRefusesASecondHandlerWithTheSameKey()
        Dim client As New HttpTcpClient
        client.AddHttpTask(New HttpTaskHandler With {.TaskKey = "k"})
        Assert.Throws(Of ArgumentException)(Sub() client.AddHttpTask(New HttpTaskHandler With {.TaskKey = "k"}))
    End Sub
End Class
