''' <summary>
''' Checks the buddy list and web browser windows that MainWindow opens, driving them through the
''' shared window test base. The buddy list test shows that nothing opens before sign-in, and
''' afterwards that the list has two more entries than the session's buddies and starts on screen.
''' The browser test waits for a page to open, then checks it is one of the listed captures, all of
''' whose addresses share one prefix. It then adds a capture with only an archive address and checks
''' that the picker's search still finds it.
''' </summary>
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
        ' Page entries are read through reflection on their archive_url property, since the
        ' element type is not referenced directly.
        Dim archiveUrls = pages.Cast(Of Object)().Select(Function(page) CStr(page.GetType().GetProperty("archive_url").GetValue(page)))
        Assert.Contains(Part(Of ComboBox)(browser, "urlHistory").Text, archiveUrls)
        Assert.All(archiveUrls, Sub(url) Assert.StartsWith("https://web.archive.org/web/", url))

        ' The HotList picker's search also finds a capture listed without an original_url.
        Dim bare As Object = Activator.CreateInstance(pages.GetType().GetGenericArguments()(0))
        bare.archive_url = "https://web.archive.org/web/1999/http://pages.prodigy.com/bare/"
        pages.Add(bare)
        Dim pickerType As Type = GetType(ProdigyWebBrowser).GetNestedType("WaybackPagePickerForm", Reflection.BindingFlags.NonPublic)
        Using picker As Form = CType(Activator.CreateInstance(pickerType, pages, String.Empty), Form)
            picker.Show()
            Part(Of TextBox)(picker, "searchBox").Text = "bare"
            Assert.Equal({bare}, Part(Of ListBox)(picker, "resultsList").Items.Cast(Of Object)())
        End Using
    End Sub
End Class
