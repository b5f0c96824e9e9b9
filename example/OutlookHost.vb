' The host's part: loads the add-in into the Outlook stand-in, does what the arguments say, unloads it.
Public Module OutlookHost
    Sub Main(args As String())
        Dim app As New Microsoft.Office.Interop.Outlook.Application
        Dim addIn As New HashcashForOutlook.Connect
        ' Loads the add-in as Office does at startup, connection first and then startup complete,
        ' so the click case can find its Hashcash button on the Standard bar.
        addIn.OnConnection(app, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, Nothing)
        addIn.OnStartupComplete(Nothing)
        ' Only args(0) picks the action; an unknown word just loads and unloads the add-in.
        Select Case args(0)
            Case "click"
                app.ActiveExplorer().CommandBars("Standard").Controls("Hashcash").Execute()
            Case "send"
                ' The send case reads four more arguments: To, CC, BCC and subject.
                Dim mail = app.CreateItem(0)
                mail.To = args(1)
                mail.CC = args(2)
                mail.BCC = args(3)
                mail.Subject = args(4)
                mail.Send()
            Case "test2"
                addIn.hashcash_test2()
            Case "leak"
                addIn.leakTests()
        End Select
        addIn.OnBeginShutdown(Nothing)
        addIn.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, Nothing)
    End Sub
End Module
