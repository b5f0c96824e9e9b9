''' <summary>
''' Tests the add-in by driving it through the stub host: Load makes a Connect and calls
''' OnConnection then OnStartupComplete, as a host start does, and most tests go through
''' OutlookHost.Main so the whole load, act and unload cycle runs. Run wraps each action, capturing
''' standard output, where the stub Send prints the header block, and collecting the text of every
''' message box the add-in opens, closing each so the action can go on. Stamped parses the printed
''' X-Hashcash headers and checks each stamp's SHA-1. The click test also needs a program named
''' hashcash that can be started to report the expected version.
''' </summary>
Public Class ConnectTests
    ' Runs the action; reads and closes each message box that it opens. Returns the boxes' texts and what it
    ' wrote to standard output.
    Private Shared Function Run(action As Action) As (Boxes As List(Of String), Output As String)
        Dim boxes As New List(Of String)
        Dim output As New StringWriter
        Dim stdout = Console.Out
        ' A WinForms timer ticks on this thread's message loop, so it fires only while the action
        ' pumps messages, as a modal message box does; each tick takes the non-public msgbox_text
        ' field of every open form by reflection.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                       boxes.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                       box.Close()
                                   Next
                               End Sub
        Console.SetOut(output)
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
            Console.SetOut(stdout)
        End Try
        Return (boxes, output.ToString())
    End Function

    Private Shared Function Load(app As Microsoft.Office.Interop.Outlook.Application) As HashcashForOutlook.Connect
        Load = New HashcashForOutlook.Connect
        Load.OnConnection(app, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, Nothing)
        Load.OnStartupComplete(Nothing)
    End Function

    ' The X-Hashcash stamps in a sent header block, each checked to be for its address with 20 zero bits.
    Private Shared Function Stamped(output As String) As String()
        ' 12 is the length of "X-Hashcash: ".
        Dim stamps = output.Split({vbCrLf, vbLf}, StringSplitOptions.None).Where(Function(line) line.StartsWith("X-Hashcash: ")).Select(Function(line) line.Substring(12)).ToArray()
        For Each stamp In stamps
            Dim hash = SHA1.Create().ComputeHash(Text.Encoding.ASCII.GetBytes(stamp))
            ' Shifts bind before Or, so this is zero only when bytes 0 and 1 are zero and the top
            ' four bits of byte 2 are zero: 00 00 0F passes, 00 00 10 fails.
            Assert.Equal(0, hash(0) Or hash(1) Or hash(2) >> 4)
        Next
        ' Field 3 of a colon-separated stamp is its resource, returned as the address.
        Return stamps.Select(Function(stamp) stamp.Split(":"c)(3)).ToArray()
    End Function

    <Fact>
    Public Sub LoadPutsOneCaptionButtonOnStandardAndReloadReusesIt()
        Dim app As New Microsoft.Office.Interop.Outlook.Application
        Load(app)
        Dim controls = app.ActiveExplorer().CommandBars("Standard").Controls
        Dim button = controls("Hashcash")
        Assert.Equal(Microsoft.Office.Core.MsoButtonStyle.msoButtonCaption, button.Style)
        Assert.True(button.Visible)
        ' Had the second load added another button, deleting one would leave a Hashcash caption
        ' and the lookup below would not throw.
        Load(app)
        button.Delete()
        Assert.ThrowsAny(Of Exception)(Function() controls("Hashcash"))
    End Sub

    <Fact>
    Public Sub UnloadTakesTheButtonOffTheBar()
        Dim app As New Microsoft.Office.Interop.Outlook.Application
        Load(app).OnBeginShutdown(Nothing)
        Assert.ThrowsAny(Of Exception)(Function() app.ActiveExplorer().CommandBars("Standard").Controls("Hashcash"))
        ' Where the start could make no button (here, no host to find the bar in), shutdown goes on.
        Load(Nothing).OnBeginShutdown(Nothing)
    End Sub

    <Fact>
    Public Sub ClickShowsTheLibraryVersion()
        Dim version = Process.Start(New ProcessStartInfo("hashcash", "-V") With {.RedirectStandardOutput = True, .UseShellExecute = False}).StandardOutput.ReadToEnd().Trim()
        Assert.Equal({"HashcashForOutlook: found and accessed hashcash.dll, version: " & version}, Run(Sub() OutlookHost.Main({"click"})).Boxes)
    End Sub

    <Fact>
    Public Sub SendStampsEachToAndCcAddressButNotBcc()
        Dim sent = Run(Sub() OutlookHost.Main({"send", "a@mail.example;b@mail.example", "c@mail.example", "d@mail.example", "Hello"}))
        Assert.Empty(sent.Boxes)
        Assert.Contains("Subject: Hello[stamped]" & vbLf & "X-Dummy-Lowercase-Header: ", sent.Output)
        Assert.Equal({"a@mail.example", "b@mail.example", "c@mail.example"}, Stamped(sent.Output))
        Assert.DoesNotContain("d@mail.example", sent.Output)
    End Sub

    <Fact>
    Public Sub SendWithNoRecipientsShowsABoxAndGoesOutUnstamped()
        ' Empty To, CC and BCC strings give the stub's Recipients no entries.
        Dim sent = Run(Sub() OutlookHost.Main({"send", "", "", "", "Hello"}))
        Assert.Equal({"HashcashForOutlook: No addresses to mint for?"}, sent.Boxes)
        Assert.DoesNotContain("X-Hashcash", sent.Output)
        Assert.Contains("Subject: Hello" & vbLf, sent.Output)
    End Sub

    <Fact>
    Public Sub Test2SendsItsMailStampedForToAndCc()
        Dim sent = Run(Sub() OutlookHost.Main({"test2"}))
        Assert.Equal({"test2: after send"}, sent.Boxes)
        Assert.Equal({"recipient@mail.example", "copy@mail.example"}, Stamped(sent.Output))
    End Sub

    <Fact>
    Public Sub LeakTestsShowsPointerDifferences()
        Dim boxes = Run(Sub() OutlookHost.Main({"leak"})).Boxes
        Assert.Equal(4, boxes.Count)
        Assert.All(boxes, Sub(box) Long.Parse(box))
    End Sub

    <Fact>
    Public Sub Long2HexAndF()
        Dim addIn As New HashcashForOutlook.Connect
        ' 258 is 0x102, padded to ten hex digits and followed by two spaces; in f, the decimal
        ' part keeps the whole value 0x123456789ABC = 20015998343868 while the hex part keeps only
        ' its low five bytes.
        Assert.Equal("0x0000000102  ", addIn.long2hex(258))
        ' Bytes above the fifth are dropped.
        Assert.Equal("20015998343868(0x3456789ABC  ) ", addIn.f(New IntPtr(&H123456789ABCL)))
    End Sub
End Class
