' Browses network resources in a tree view, loading each branch only when it is expanded. Load
' adds the providers from WNET.GetProviders as root nodes. Expanding a root lists domains and
' computers, expanding a deeper network node lists the items under it, and expanding a node whose
' text is an existing directory lists its subdirectories. The button finds the selected node's
' root provider and shows the parent name that WNET.GetParent returns.
Option Strict On
Option Explicit On 
Imports System.Runtime.InteropServices
Imports System.DirectoryServices

Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Windows Forms needs the single-threaded apartment that STAThread sets on the UI thread.
    ''' </summary>
    <STAThread()> Public Shared Sub Main()
        Application.Run(New Form1)
    End Sub

    Private Sub AddProviders()
        Dim Provider As String
        Dim NewNode As TreeNode

        Dim Providers() As String = WNET.GetProviders
        If Providers.Length > 0 Then
            For Each Provider In Providers
                NewNode = TreeView1.Nodes.Add(Provider)
                ' The dummy child makes the tree draw an expand glyph. BeforeExpand removes it and
                ' loads the real children, and every Add method repeats this pattern.
                NewNode.Nodes.Add("Temp")
            Next
        End If
    End Sub

    Private Sub AddDomains(ByVal ParentNode As TreeNode)
        Dim Domain As String
        Dim NewNode As TreeNode

        ' GetServers does not use ParentNode, so every provider root gets the same list.
        Dim Domains() As String = WNET.GetServers
        If Domains.Length > 0 Then
            For Each Domain In Domains
                NewNode = ParentNode.Nodes.Add(Domain)
                NewNode.Nodes.Add("Temp")
            Next
        End If
    End Sub

    Private Sub AddSubItems(ByVal ParentNode As TreeNode)
        Dim Server As String
        Dim NewNode As TreeNode

        Dim SubItems() As String = WNET.GetSubItems(ParentNode.Text)
        If SubItems.Length > 0 Then
            For Each Server In SubItems
                NewNode = ParentNode.Nodes.Add(Server)
                NewNode.Nodes.Add("Temp")
            Next
        End If
    End Sub

    Private Sub AddSubDirs(ByVal ParentNode As TreeNode)
        Dim Dir As String
        Dim NewNode As TreeNode

        ' ParentNode.Text is a full path, so GetDirectories returns full paths, e.g. C:\Data gives
        ' C:\Data\Logs. Each child therefore passes the Directory.Exists test when it is expanded
        ' in turn.
        Dim Dirs() As String = System.IO.Directory.GetDirectories(ParentNode.Text)
        If Dirs.Length > 0 Then
            For Each Dir In Dirs
                NewNode = ParentNode.Nodes.Add(Dir)
                NewNode.Nodes.Add("Temp")
            Next
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AddProviders()
    End Sub

    Private Sub TreeView1_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView1.BeforeExpand
        Cursor.Current = Cursors.WaitCursor
        ' This removes the placeholder, or the children of an earlier expansion, so the branch is
        ' rebuilt each time it opens.
        e.Node.Nodes.Clear()

        Try
            ' The directory test comes first. A node without a parent is a provider, and any other
            ' node is a network item. An error in any branch is caught and leaves the node with no
            ' children.
            If System.IO.Directory.Exists(e.Node.Text) = True Then
                AddSubDirs(e.Node)
            Else
                If e.Node.Parent Is Nothing Then
                    AddDomains(e.Node)
                Else
                    AddSubItems(e.Node)
                End If
            End If
        Catch
        End Try

        Cursor.Current = Cursors.Default
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If Not TreeView1.SelectedNode Is Nothing Then
            ' The root of the selected item's branch is its provider.
            Dim Provider As TreeNode = TreeView1.SelectedNode
            Do Until Provider.Parent Is Nothing
                Provider = Provider.Parent
            Loop
            MsgBox(WNET.GetParent(TreeView1.SelectedNode.Text, Provider.Text))
        End If
    End Sub
End Class
