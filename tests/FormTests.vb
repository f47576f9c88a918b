' Drives Form1 and WNET as the program joins them, over a network file that each test writes and
' WNET_NETWORK names, served by the stand-ins of stubs/.
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new FormTests for each Fact, so every test gets its own empty temp file, and
    ''' Dispose deletes it afterwards.
    ''' </summary>
    Private ReadOnly NetworkFile As String = IO.Path.GetTempFileName
    Private ReadOnly Window As New Form1

    Public Sub New()
        ' The lines are written with | and then turned into tabs, giving the parent, remote name
        ' and class fields split by tabs. Provider lines have an empty parent.
        IO.File.WriteAllText(NetworkFile, Join({
            "|Microsoft Windows-netværk|Provider",
            "|Web Client Network|Provider",
            "Microsoft Windows-netværk|WORKGROUP|Domain",
            "Microsoft Windows-netværk|OFFICE|Domain",
            "WORKGROUP|\\ALPHA|Computer"}, vbLf).Replace("|", vbTab))
        ' The variable is process-wide, so this must run before the window first shows. The
        ' network is read through it on each lookup.
        Environment.SetEnvironmentVariable("WNET_NETWORK", NetworkFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Window.Dispose()
        IO.File.Delete(NetworkFile)
    End Sub

    Private Function Tree() As TreeView
        ' Single throws unless the form holds exactly one TreeView, so a second tree would break
        ' every test that calls this.
        Return Window.Controls.OfType(Of TreeView).Single
    End Function

    Private Shared Function Texts(ByVal Node As TreeNode) As String()
        ' Only direct children are returned, in order, so the assertions check both order and
        ' depth.
        Return Node.Nodes.Cast(Of TreeNode).Select(Function(Child) Child.Text).ToArray
    End Function

    <Fact> Public Sub MainOpensTheWindow()
        Dim Seen As String = Nothing
        ' Form1.Main blocks inside its own message loop until the window closes. An Idle handler
        ' is the way to inspect the form from within that loop, and Seen stops it from running
        ' again while Close is processed.
        Dim Look As EventHandler = Sub(s, e)
                                       If Seen IsNot Nothing Then Return
                                       Dim Main As Form = Application.OpenForms(0)
                                       Seen = Join(Main.Controls.Cast(Of Control).Select(Function(C) C.GetType.Name & ":" & C.Text).ToArray, ",")
                                       Main.Close()
                                   End Sub
        AddHandler Application.Idle, Look
        Form1.Main()
        RemoveHandler Application.Idle, Look
        Assert.Equal("Button:Who is the Parent?,TreeView:", Seen)
    End Sub

    <Fact> Public Sub LoadListsOnlyTheWindowsProviders()
        Window.Show()
        ' Of the two Provider lines, only the first becomes a root. Each root holds a single
        ' "Temp" child, so it can be expanded before its items are read.
        Assert.Equal({"Microsoft Windows-netværk"}, Tree.Nodes.Cast(Of TreeNode).Select(Function(Node) Node.Text))
        Assert.Equal({"Temp"}, Texts(Tree.Nodes(0)))
    End Sub

    <Fact> Public Sub GetProvidersThrowsWithoutANetwork()
        IO.File.Delete(NetworkFile)
        ' xUnit's Throws demands the exact type, so a derived exception such as a file-not-found
        ' error would fail this test.
        Assert.Throws(Of Exception)(Function() WNET.GetProviders)
    End Sub

    <Fact> Public Sub ExpandingAProviderListsItsDomains()
        Window.Show()
        Tree.Nodes(0).Expand()
        ' Expanding replaces the placeholder with the domains in file order, and each domain gets
        ' its own "Temp" placeholder.
        Assert.Equal({"WORKGROUP", "OFFICE"}, Texts(Tree.Nodes(0)))
        Assert.Equal({"Temp"}, Texts(Tree.Nodes(0).Nodes(1)))
    End Sub

    <Fact> Public Sub ExpandingADomainOrAServerListsItsItems()
        Window.Show()
        Tree.Nodes(0).Expand()
        Dim Domain As TreeNode = Tree.Nodes(0).Nodes(0)
        Domain.Expand()
        Assert.Equal({"\\ALPHA"}, Texts(Domain))
        Dim Unknown As TreeNode = Domain.Nodes.Add("\\NOWHERE")
        Unknown.Nodes.Add("Temp")
        Unknown.Expand()
        ' No line has \\NOWHERE as parent, so the placeholder is removed and nothing takes its
        ' place.
        Assert.Empty(Texts(Unknown))
    End Sub

    <Fact> Public Sub ExpandingAFolderListsItsFolders()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)
        IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "a", "b"))
        Try
            Window.Show()
            Dim Node As TreeNode = Tree.Nodes.Add(Folder)
            Node.Nodes.Add("Temp")
            Node.Expand()
            ' Child nodes carry full paths, not bare folder names.
            Assert.Equal({IO.Path.Combine(Folder, "a")}, Texts(Node))
            Node.Nodes(0).Expand()
            Assert.Equal({IO.Path.Combine(Folder, "a", "b")}, Texts(Node.Nodes(0)))
        Finally
            ' The recursive delete runs even when an assertion fails.
            IO.Directory.Delete(Folder, True)
        End Try
    End Sub

    <Fact> Public Sub TheButtonShowsTheSelectedItemsParent()
        Assert.Null(WNET.GetParent("\\NOWHERE", "Microsoft Windows-netværk"))
        ' The button asks under the provider at the top of the selected item's branch, whatever its name.
        IO.File.WriteAllText(NetworkFile, Join({"|Microsoft Windows Network|Provider", "Microsoft Windows Network|WORKGROUP|Domain", "WORKGROUP|\\ALPHA|Computer"}, vbLf).Replace("|", vbTab))
        Window.Show()
        Tree.Nodes(0).Expand()
        Tree.Nodes(0).Nodes(0).Expand()
        ' The line for \\ALPHA gives WORKGROUP as its parent.
        Tree.SelectedNode = Tree.Nodes(0).Nodes(0).Nodes(0)
        Dim Shown As String = Nothing
        Dim Look As EventHandler = Sub(s, e)
                                       Dim Box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(F) F.GetType.Name = "MessageBoxForm")
                                       If Box Is Nothing Then Return
                                       ' The message box is modal, so its text is read by
                                       ' reflection from a non-public field while Idle fires, and
                                       ' closing it lets PerformClick return.
                                       Shown = CStr(Box.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Box))
                                       Box.Close()
                                   End Sub
        AddHandler Application.Idle, Look
        Window.Controls.OfType(Of Button).Single.PerformClick()
        RemoveHandler Application.Idle, Look
        Assert.Equal("WORKGROUP", Shown)
    End Sub
End Class
