Imports System.Reflection
Imports VelnoDex.SetupManager

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives Form1 as its user does: shows it, types into its fields and clicks its buttons by their
''' names, chooses FolderToChoose in the folder dialogs it opens and closes its message boxes,
''' keeping their caption and text in Dialogs. The window runs in a new empty current folder
''' (where Mono puts "C:\..." paths).
''' </summary>
Public NotInheritable Class WindowDriver
    Implements IDisposable

    Public ReadOnly Window As New Form1()
    Public ReadOnly Dialogs As New List(Of String)
    Public ReadOnly WorkFolder As String = Path.Combine(Path.GetTempPath(), "velnodex-" & Guid.NewGuid().ToString("N"))
    Public FolderToChoose As String
    Private ReadOnly previousFolder As String = Environment.CurrentDirectory
    Private WithEvents dialogTimer As New Timer With {.Interval = 100}

    Public Sub New()
        Directory.CreateDirectory(WorkFolder)
        Environment.CurrentDirectory = WorkFolder
        Window.Show()
        dialogTimer.Start()
    End Sub

    Public Function Field(name As String) As Control
        Return Window.Controls(name)
    End Function

    Public Sub Type(name As String, text As String)
        Field(name).Text = text
    End Sub

    Public Sub Click(name As String)
        CType(Field(name), Button).PerformClick()
    End Sub

    ''' <summary>Calls watcher with the log's text each time a line is added to it.</summary>
    Public Sub WatchLog(watcher As Action(Of String))
        Dim logBox = Field("rtbLog")
        AddHandler logBox.TextChanged, Sub() watcher(logBox.Text)
    End Sub

    Public ReadOnly Property Log As String
        Get
            Return Field("rtbLog").Text
        End Get
    End Property

    Private Sub AnswerDialogs(sender As Object, e As EventArgs) Handles dialogTimer.Tick
        For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot Window).ToList()
            Dim tree = dialog.Controls.OfType(Of TreeView)().FirstOrDefault()
            If tree IsNot Nothing Then
                tree.SelectedNode = FindFolder(tree.Nodes, FolderToChoose, True)
                dialog.AcceptButton.PerformClick()
            Else
                Dim text = dialog.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                Dialogs.Add(dialog.Text & vbLf & CStr(text?.GetValue(dialog)))
                dialog.Close()
            End If
        Next
    End Sub

    ' Opens the nodes of Mono's folder tree down to the folder, as a user clicks through it.
    Private Shared Function FindFolder(nodes As TreeNodeCollection, folder As String, top As Boolean) As TreeNode
        For Each node As TreeNode In nodes
            Dim nodePath = CStr(node.GetType().GetField("realPath", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(node))
            If nodePath = folder Then Return node
            If top OrElse nodePath = "MyComputer://" OrElse folder.StartsWith(nodePath.TrimEnd("/"c) & "/") Then
                node.Expand()
                Dim found = FindFolder(node.Nodes, folder, False)
                If found IsNot Nothing Then Return found
            End If
        Next
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        dialogTimer.Stop()
        Window.Dispose()
        Environment.CurrentDirectory = previousFolder
        ' rm, as Mono's Directory.Delete maps the backslashes of the "C:\..." names left in it.
        Process.Start("rm", "-rf """ & WorkFolder & """").WaitForExit()
    End Sub

End Class
