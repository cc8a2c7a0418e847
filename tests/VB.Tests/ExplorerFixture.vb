Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports System.Threading.Tasks
Imports iExplorer
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A local HTTP listener on 127.0.0.1 that serves the update file.
''' </summary>
Public Class UpdateServer
    Implements IDisposable
    ''' <summary>
    ''' Dispose closes it, which makes the blocking GetContext throw and so ends the serving thread.
    ''' </summary>
    Private ReadOnly listener As New HttpListener
    ''' <summary>
    ''' Read anew for each request, so a test can swap it between checks: a version line, an empty
    ''' line, then the notes.
    ''' </summary>
    Public Content As String = "0.0.0.1" & vbLf & vbLf & "nothing new"
    ''' <summary>
    ''' Counts answered requests; the serving thread bumps it with Interlocked while tests read it
    ''' on their own threads.
    ''' </summary>
    Public Requests As Integer
    Public ReadOnly Url As String

    Public Sub New()
        ' Binding to port 0 lets the system pick a free port, which is noted and released so the
        ' HTTP listener can claim it.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Url = "http://127.0.0.1:" & port & "/upgrade.txt"
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        ' Answers every request with the current Content until the listener closes; the exception
        ' that closing raises is the normal way out and is swallowed.
        Dim serve As New Thread(Sub()
                                    Try
                                        Do
                                            Dim ctx As HttpListenerContext = listener.GetContext()
                                            Interlocked.Increment(Requests)
                                            Dim body As Byte() = Text.Encoding.UTF8.GetBytes(Content)
                                            ctx.Response.OutputStream.Write(body, 0, body.Length)
                                            ctx.Response.Close()
                                        Loop
                                    Catch ex As Exception
                                    End Try
                                End Sub)
        ' Background, so a thread still blocked in GetContext cannot keep the test process alive.
        serve.IsBackground = True
        serve.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class

''' <summary>
''' The program's main window, started as the application framework starts it (Form1's default
''' instance) on its own UI thread, with the device stand-in's devices in a temporary folder:
''' "Phone" (Media and Apps) and the jailbroken "JBPhone" (Root Directory).
''' </summary>
Public Class ExplorerFixture
    Implements IDisposable
    ''' <summary>
    ''' A new folder for each run under the temp path, so leftovers from an earlier run never
    ''' collide.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath, "vbtests-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Devices As String = Path.Combine(Root, "devices")
    Public ReadOnly Server As New UpdateServer
    Public Form As Form1

    Public Sub New()
        ' Each test works in its own folder under Phone/Media (Trash, Make, Names, Upload and so
        ' on), since all tests share one form and one device.
        Dim media As String = Path.Combine(Devices, "Phone", "Media")
        For Each folder As String In {"DCIM/100APPLE", "Music", "Docs/Inner", "Upload", "Trash", "Make", "Names/OldDir", "Root"}
            Directory.CreateDirectory(Path.Combine(media, folder))
        Next
        ' 64×48 so the preview test can check the size of the decoded picture.
        Using picture As New Bitmap(64, 48)
            picture.Save(Path.Combine(media, "DCIM/100APPLE/IMG_0001.JPG"), Imaging.ImageFormat.Jpeg)
        End Using
        ' 3000 zero bytes, the length the copy test checks; clip.mov's 100 zero bytes are no valid
        ' image, which sends it to the video player.
        File.WriteAllBytes(Path.Combine(media, "Music/song.mp3"), New Byte(2999) {})
        File.WriteAllBytes(Path.Combine(media, "Music/clip.mov"), New Byte(99) {})
        File.WriteAllText(Path.Combine(media, "Docs/a.txt"), "0123456789")
        ' 1536 bytes, listed as 1.5 KB; a.txt's 10 characters are listed as 10 B.
        File.WriteAllBytes(Path.Combine(media, "Docs/big.bin"), New Byte(1535) {})
        File.WriteAllText(Path.Combine(media, "Docs/.hidden"), "h")
        ' A fixed write time so the date column can be asserted.
        For Each name As String In {"Docs/a.txt", "Docs/big.bin"}
            File.SetLastWriteTimeUtc(Path.Combine(media, name), New Date(2020, 5, 17, 8, 30, 0))
        Next
        File.WriteAllText(Path.Combine(media, "Trash/x.txt"), "x")
        File.WriteAllText(Path.Combine(media, "Trash/y.txt"), "y")
        File.WriteAllText(Path.Combine(media, "Names/old.txt"), "o")
        Directory.CreateDirectory(Path.Combine(Devices, "Phone", "Apps", "com.example.notes", "Documents"))
        File.WriteAllText(Path.Combine(Devices, "Phone", "Apps", "com.example.notes", "Documents", "readme.txt"), "r")
        ' 16000000000 bytes / 1024³ ≈ 14.9, the figure the capacity label is checked for.
        File.WriteAllText(Path.Combine(Devices, "Phone", "capacity"), "16000000000")
        ' JBPhone gets a Root Directory, whose tree paths map to the afc2 service in the
        ' path-mapping test.
        Directory.CreateDirectory(Path.Combine(Devices, "JBPhone", "Root Directory", "var"))
        Directory.CreateDirectory(Path.Combine(Devices, "JBPhone", "Media"))
        Directory.CreateDirectory(Path.Combine(Root, "drop"))
        ' Set before the UI thread starts Form1, which then connects to the devices found in this
        ' folder.
        Environment.SetEnvironmentVariable("PODPHONE2_DEVICES", Devices)

        ' Settings are pinned before Form1 loads so every test starts from known values: hidden
        ' files shown, previews on selection and up to 10 MB, the root-directory warning shown.
        My.Settings.doNotShowShareiExplorerWindow = True
        My.Settings.bookMarkNames = Nothing
        My.Settings.bookMarkPaths = Nothing
        My.Settings.showHiddenFiles = True
        My.Settings.maxPreviewMBFileSize = 10
        My.Settings.previewsOnlyOnDoubleClick = False
        My.Settings.allowAFC2 = True
        My.Settings.hideJBwarning = False
        ' Application-scoped settings are read-only properties, so the indexer points update
        ' checks and crash reports at the local server.
        My.Settings("updateCheckURL") = Server.Url
        My.Settings("crashReportURL") = Server.Url.Replace("upgrade.txt", "report")

        ' Signals once Form1 is on screen; the handler is attached before Application.Run so the
        ' event can't be missed.
        Dim shown As New ManualResetEvent(False)
        Dim ui As New Thread(Sub()
                                 ' The default instance, so code that names Form1 directly, such
                                 ' as the preview dialog's Form1.iphoneFromFullPath call, reaches
                                 ' this very window.
                                 Form = My.MyProject.Forms.Form1
                                 AddHandler Form.Shown, Sub() shown.Set()
                                 Application.Run(Form)
                             End Sub)
        ' Windows Forms and its ActiveX controls need a single-threaded apartment.
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        Assert.True(shown.WaitOne(60000), "Form1 was not shown")
        ' Phone and JBPhone must both be in the tree before any test runs.
        WaitFor(Function() Form.TreeView1.Nodes.Count = 2, "both devices connected")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
        ' Deletion errors are ignored so that cleanup never fails the run.
        Try
            Directory.Delete(Root, True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Marshals to the UI thread and blocks until the delegate returns; a handler that opens a
    ''' modal dialog therefore blocks here until the dialog closes.
    ''' </summary>
    Public Function Ui(Of T)(f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    Public Sub Ui(a As Action)
        Form.Invoke(a)
    End Sub

    ''' <summary>Runs one of Form1's own (private) handlers on the UI thread.</summary>
    Public Sub Handler(name As String, ParamArray args() As Object)
        ' Finds the handler by name, private ones included, and passes args as its parameters,
        ' which must match in count and type.
        Ui(Sub() GetType(Form1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(Form, args))
    End Sub

    Public Function Field(Of T)(name As String) As T
        ' Only non-public instance fields are found, such as the form's dialog fields.
        Return Ui(Function() CType(GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), T))
    End Function

    Public Sub WaitFor(condition As Func(Of Boolean), what As String)
        ' Polls every 100 ms for up to 30 s, and runs the condition on the UI thread because it
        ' reads controls.
        Dim deadline As Date = Date.Now.AddSeconds(30)
        Do
            If Ui(condition) Then Return
            Thread.Sleep(100)
        Loop While Date.Now < deadline
        Throw New TimeoutException(what)
    End Sub

    Public Shared Sub WaitForFile(path As String)
        Dim deadline As Date = Date.Now.AddSeconds(30)
        Do Until File.Exists(path) OrElse Date.Now > deadline
            Thread.Sleep(100)
        Loop
        ' The extra 300 ms gives the writer time to finish after the file appears.
        Thread.Sleep(300)
        Assert.True(File.Exists(path), path)
    End Sub

    ''' <summary>
    ''' Opens folders down a tree path as the user clicks them (select, then expand), from the device
    ''' node on.
    ''' </summary>
    Public Sub Go(treePath As String)
        Ui(Sub()
               Dim nodes As TreeNodeCollection = Form.TreeView1.Nodes
               For Each part As String In treePath.Split("/"c)
                   ' Matches node text exactly and takes the first match at each level.
                   Dim node As TreeNode = nodes.Cast(Of TreeNode).FirstOrDefault(Function(n) n.Text = part)
                   If node Is Nothing Then Throw New InvalidOperationException("no node " & part & " in " & treePath & ": " & String.Join(",", nodes.Cast(Of TreeNode).Select(Function(n) n.Text)))
                   ' Selecting before expanding lets the form list the folder as a click would;
                   ' expanding then provides the children for the next part.
                   Form.TreeView1.SelectedNode = node
                   node.Expand()
                   nodes = node.Nodes
               Next
           End Sub)
        ' The form's current folder path is exactly the slash-joined node texts.
        Assert.Equal(treePath, Ui(Function() Form.currentFolderPath))
    End Sub

    Public Function Names() As String()
        Return Ui(Function() Form.ListView1.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
    End Function

    Public Function Row(name As String) As String()
        ' SubItems(0) is the item's own text, so index 1 is the type, 2 the size and 3 the date.
        Return Ui(Function() Form.ListView1.Items.Cast(Of ListViewItem).First(Function(i) i.Text = name).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text).ToArray())
    End Function

    Public Sub SelectOnly(name As String)
        Ui(Sub()
               For Each item As ListViewItem In Form.ListView1.Items
                   ' Every item is set, so earlier selections are cleared; the selection changes
                   ' run the form's preview handlers.
                   item.Selected = (item.Text = name)
               Next
           End Sub)
    End Sub

    Public Function OnPhone(devicePath As String) As String
        Return Path.Combine(Devices, "Phone", "Media", devicePath)
    End Function

    ''' <summary>
    ''' Waits for a visible form of type T (a dialog opened by the program), runs act on its thread
    ''' and closes it if act left it open.
    ''' </summary>
    Public Shared Function Answer(Of T As Form)(act As Action(Of T)) As Task
        ' Runs off the UI thread so it can start before a call that opens a modal dialog, which
        ' stays blocked until this closes the dialog.
        Return Task.Run(Sub()
                            Dim deadline As Date = Date.Now.AddSeconds(30)
                            Do
                                Dim dlg As T = Nothing
                                Try
                                    ' OpenForms is copied at once; if another thread changes it
                                    ' during the copy, the InvalidOperationException is caught and
                                    ' the search is retried.
                                    dlg = Application.OpenForms.Cast(Of Form).ToArray().OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
                                Catch ex As InvalidOperationException
                                End Try
                                If dlg IsNot Nothing Then
                                    ' A short pause so the dialog finishes loading before act
                                    ' touches it.
                                    Thread.Sleep(200)
                                    dlg.Invoke(Sub() act(dlg))
                                    Try
                                        ' Close errors are ignored, since act may already have
                                        ' closed and disposed the dialog.
                                        dlg.Invoke(Sub() If dlg.Visible Then dlg.Close())
                                    Catch ex As Exception
                                    End Try
                                    Return
                                End If
                                Thread.Sleep(100)
                            Loop While Date.Now < deadline
                            ' Reaches the test as an AggregateException when it waits on the task.
                            Throw New TimeoutException(GetType(T).Name)
                        End Sub)
    End Function

    Public Shared Function Find(Of T As Control)(parent As Control, name As String) As T
        ' Searches all nested controls; First throws when no control has that name.
        Return CType(parent.Controls.Find(name, True).First(), T)
    End Function
End Class
