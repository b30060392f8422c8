Public Class BrowserAndBuddyListTests
    Inherits WindowTestBase

    <Fact>
    Public Sub TheBuddyListOpensOnlyOnceSignedIn()
        Main.OpenBuddyList()
        Assert.Null(WindowPointers.BuddyListWindow)

        SignIn()
        Main.OpenBuddyList()

        Dim buddyList As BuddyList = WindowPointers.BuddyListWindow
        Assert.True(buddyList.Visible)
        Dim entries As ListBox = Part(Of ListBox)(buddyList, "buddyListBox")
        Assert.Equal(Main.CurrentSession.BuddyList.Count + 2, entries.Items.Count)
        Assert.True(Screen.PrimaryScreen.WorkingArea.Contains(buddyList.Location))
    End Sub

    <Fact>
    Public Sub TheWebBrowserLoadsTheShippedPageListAndOpensOneOfItsPages()
        SignIn()
        Main.OpenWebBrowserWindow()

        Dim browser As ProdigyWebBrowser = WindowPointers.WebBrowserWindow
        WaitUntil(Function() Part(Of ComboBox)(browser, "urlHistory").Text.Length > 0, "a page to open")
        Dim pages As IList = Part(Of IList)(browser, "pages")
        Assert.NotEmpty(pages)
        Dim archiveUrls = pages.Cast(Of Object)().Select(Function(page) CStr(page.GetType().GetProperty("archive_url").GetValue(page)))
        Assert.Contains(Part(Of ComboBox)(browser, "urlHistory").Text, archiveUrls)
        Assert.All(archiveUrls, Sub(url) Assert.StartsWith("https://web.archive.org/web/", url))
    End Sub
End Class
