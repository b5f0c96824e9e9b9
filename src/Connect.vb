' Outlook add-in that adds a hashcash stamp to each outgoing message by calling a native hashcash
' library. OnConnection stores the host application and binds oApp, so Outlook's ItemSend event
' reaches Application_ItemSend. That handler mints one stamp per To and CC address through
' dll_mint, then writes the stamp lines into a named header property through a Redemption
' SafeMailItem. A toolbar button, created in OnStartupComplete and deleted in OnBeginShutdown,
' only reports whether the library can be loaded. The remaining public members are test and debug
' helpers.
Option Strict Off
Option Explicit On

Imports Microsoft.Office.Core
Imports Extensibility
Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>The object for implementing an Add-In.</summary>
<GuidAttribute("8CD1EBDB-BA32-433D-A375-49FE7ADF610E"), ProgIdAttribute("HashcashForOutlook.Connect")> _
Public Class Connect
    Implements Extensibility.IDTExtensibility2

    ''' <summary>
    ''' Declare uses ANSI marshalling by default, so the library's returned C string becomes a VB
    ''' String.
    ''' </summary>
    Private Declare Function HashcashVersion Lib "hashcash.dll" Alias "hashcash_version" () As String
    ''' <summary>
    ''' stampPtr is the address of a pointer-wide slot that the library fills with a pointer to a
    ''' stamp it has allocated; a result above zero means success.
    ''' </summary>
    Private Declare Function HashcashMint Lib "hashcash.dll" Alias "hashcash_mint" (ByVal time_now As Integer, ByVal time_width As Short, ByVal resource As String, ByVal bits As Short, ByVal anon_period As Integer, ByVal stampPtr As IntPtr, ByVal anon_random As Integer, ByVal tries_taken As Integer, ByVal ext As Integer, ByVal compress As Short, ByVal cb As Integer, ByVal user_arg As Integer) As Short
    ''' <summary>
    ''' Releases the stamp buffer that the library allocated, so it is not freed with a .NET
    ''' allocator.
    ''' </summary>
    Private Declare Sub HashcashFree Lib "hashcash.dll" Alias "hashcash_free" (ByVal addr As IntPtr)

    Dim WithEvents oApp As Outlook.Application
    Dim WithEvents MyButton As CommandBarButton
    Private applicationObject As Object
    Private addInInstance As Object
    Const addin_name As String = "HashcashForOutlook"

    Public Sub OnBeginShutdown(ByRef custom As System.Array) _
        Implements Extensibility.IDTExtensibility2.OnBeginShutdown
        ' Removing the button from the Standard bar means the lookup in the next OnStartupComplete
        ' finds nothing and adds a fresh one.
        If Not MyButton Is Nothing Then MyButton.Delete()
        MyButton = Nothing
    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
    End Sub

    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
        ' Controls("Hashcash") raises an error when no such control exists; resuming leaves
        ' MyButton as Nothing, which drives the Add branch below.
        On Error Resume Next
        With applicationObject.ActiveExplorer.CommandBars
            Dim oBar As CommandBar = .Item("Standard")
            MyButton = oBar.Controls("Hashcash")
            If MyButton Is Nothing Then
                ' Type 1 is msoControlButton.
                MyButton = oBar.Controls.Add(1)
                With MyButton
                    .Caption = "Hashcash"
                    .TooltipText = "Hashcash for Outlook plugin is loaded. Click to check if hashcash.dll is installed."
                    ' Set the appearance, on this case, caption only
                    .Style = MsoButtonStyle.msoButtonCaption
                    ' Set a unique tag to find the button later even if it is moved or copied
                    .Tag = "Hashcash"
                    ' Hook up an event handler
                    .OnAction = "!<HashcashForOutlook.Connect>"
                    ' Make sure the button is visible
                    .Visible = True
                End With
            End If
        End With
    End Sub

    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, _
        ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
    End Sub

    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, _
        ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection

        ' The host arrives late-bound; assigning it to the WithEvents field oApp is what
        ' subscribes Application_ItemSend.
        applicationObject = application
        addInInstance = addInInst

        oApp = applicationObject
    End Sub

    Public Sub Application_ItemSend(ByVal Item As Object, _
        ByRef Cancel As Boolean) Handles oApp.ItemSend
        Dim i As Integer
        Dim X_HC As String
        Dim mintResult As String
        Dim AlreadyStamped As String
        Dim SafeMail As Object

        Item.Save()     '--- required to set .ReceivedByName and .Sender... but marking it as non-modified will trigger Application_ItemSend() again

        ' Cancel is never set here, so a message with no recipients is still sent, just unstamped.
        If Item.recipients.count <= 0 Then
            MsgBox("HashcashForOutlook: No addresses to mint for?", MsgBoxStyle.OkOnly)
        Else
            Try
                SafeMail = CreateObject("Redemption.SafeMailItem")
            Catch
                MsgBox("HashcashForOutlook: Could not create Redemption.SafeMailItem. Do you have Outlook Redemption installed?", MsgBoxStyle.OkOnly)
                ' Leaving here also lets the send go ahead with no stamp.
                Exit Sub
            End Try

            SafeMail.Item = Item

            X_HC = ""

            For i = 1 To Item.Recipients.Count
                ' Outlook recipient types are 1 for To, 2 for CC and 3 for BCC, so BCC addresses
                ' get no stamp.
                If (Item.Recipients(i).Type <= 2) Then
                    mintResult = dll_mint(Item.Recipients(i).Address)
                    ' A line break is added only between two non-empty parts, so a failed mint
                    ' leaves no blank line; two good recipients give "X-Hashcash: s1", CRLF,
                    ' "X-Hashcash: s2".
                    If X_HC <> "" And mintResult <> "" Then
                        X_HC = X_HC + vbCrLf
                    End If
                    If mintResult <> "" Then
                        X_HC = X_HC + "X-Hashcash: " + mintResult
                    Else
                        MsgBox("HashcashForOutlook: empty mintResult for i=" + CStr(i) + ", " & Item.recipients(i).Address)
                    End If
                End If
            Next i

            ' GetIDsFromNames resolves the header name under this property set GUID to a property
            ' ID whose low 16 bits hold no type yet.
            Dim headerPropID = SafeMail.GetIDsFromNames("{00020386-0000-0000-C000-000000000046}", "X-Dummy-Lowercase-Header")
            ' OR with 30 (0x1E) sets those type bits to the 8-bit string type, producing a
            ' complete property tag for Fields.
            headerPropID = headerPropID Or 30    ' property type PT_STRING8
            ' All stamp lines go into this one property's value, each after a CRLF.
            SafeMail.Fields(headerPropID) = "This is a workaround. Next lines contain headers which outlook " + "won't 'help' converting to lowercase!" + vbCrLf + X_HC

            If AlreadyStamped <> "" Then
                AlreadyStamped = ""
            Else
                AlreadyStamped = "[stamped]"
            End If

            ' AlreadyStamped is a local that starts empty in each call, so this step appends
            ' "[stamped]".
            SafeMail.Subject = "" & SafeMail.Subject & AlreadyStamped

            SafeMail.Save()

        End If
    End Sub


    Private Sub MyButton_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles MyButton.Click
        Try
            ' The first call into the library loads hashcash.dll; if the library cannot be found,
            ' that call throws and the Catch shows the reinstall message.
            MsgBox("HashcashForOutlook: found and accessed hashcash.dll, version: " + HashcashVersion(), MsgBoxStyle.OkOnly)
        Catch
            MsgBox("HashcashForOutlook: couldn't find hashcash.dll - try reinstalling", MsgBoxStyle.OkOnly)
        End Try

    End Sub

    'I also used this to check leaks in outlook 08...
    Public Sub leakTests()
        Dim d As Long
        Dim orig_LPhdr As IntPtr = Marshal.AllocCoTaskMem(IntPtr.Size)
        Dim LPhdr As IntPtr

        d = DateDiff("s", "01/01/1970 00:00:00", Now.ToUniversalTime)
        ' The first mint, at 3 bits so it finishes fast, records orig_val as the reference
        ' address; each later stamp's address is shown as an offset from it.
        HashcashMint(d, 0, "leak_test" + vbNullChar, 3, 0, orig_LPhdr, 0, 0, 0, 1, 0, 0)
        Dim orig_val As IntPtr = Marshal.ReadIntPtr(orig_LPhdr)
        HashcashFree(Marshal.ReadIntPtr(orig_LPhdr))

        For i As Integer = 1 To 3
            If HashcashMint(d, 0, "leak_test" + vbNullChar, 3, 0, orig_LPhdr, 0, 0, 0, 1, 0, 0) > 0 Then
                LPhdr = Marshal.ReadIntPtr(orig_LPhdr)
                MsgBox(LPhdr.ToInt64 - orig_val.ToInt64)
                HashcashFree(Marshal.ReadIntPtr(orig_LPhdr))
            Else
                MsgBox("hashcash mint err!")
            End If
            ' An empty delay loop between mints.
            For j As Integer = 1 To 100 : Next j
        Next i

        LPhdr = Marshal.ReadIntPtr(orig_LPhdr)
        MsgBox(LPhdr.ToInt64 - orig_val.ToInt64)

    End Sub

    Public Sub hashcash_test2()
        Dim T1
        ' Item type 0 is a mail item; Send fires ItemSend, so this drives Application_ItemSend
        ' with one To, one CC and one BCC recipient.
        T1 = applicationObject.CreateItem(0)      ' --- olMail
        T1.To = "recipient@mail.example"
        T1.CC = "copy@mail.example"
        T1.BCC = "copy+hidden@mail.example"
        T1.Subject = "fran hashcash_test2"
        T1.Send()
        MsgBox("test2: after send", MsgBoxStyle.OkOnly)
    End Sub

    Public Sub LPdebug(ByVal pre As String, ByVal LPstamp As IntPtr)
    End Sub

    Public Function f(ByVal x As IntPtr) As String
        ' Gives the pointer's decimal text followed by its long2hex form in parentheses.
        f = x.ToString + "(" + long2hex(x.ToInt64) + ") "
    End Function

    ''' <summary>
    ''' Takes the low five bytes of a non-negative value, low byte first, prepending each as two hex
    ''' digits; the two spaces are appended to the end of the text, not placed between the bytes.
    ''' For 258, the bytes 02 and 01 are taken, then 00 three times, giving "0x0000000102" followed
    ''' by two spaces.
    ''' </summary>
    Public Function long2hex(ByVal x As Long) As String
        long2hex = ""
        long2hex = Right("00" + Hex(x Mod 256), 2) + long2hex
        ' Int of a floating division drops the byte just printed; for 258 this gives Int(1.0078) =
        ' 1.
        x = Int(x / 256)
        long2hex = Right("00" + Hex(x Mod 256), 2) + long2hex
        x = Int(x / 256)
        long2hex = long2hex + " "
        long2hex = Right("00" + Hex(x Mod 256), 2) + long2hex
        x = Int(x / 256)
        long2hex = Right("00" + Hex(x Mod 256), 2) + long2hex
        x = Int(x / 256)
        long2hex = long2hex + " "
        long2hex = Right("00" + Hex(x Mod 256), 2) + long2hex
        x = Int(x / 256)
        long2hex = "0x" + long2hex
    End Function

    Public Function dll_mint(ByVal strIn As String) As String
        Dim orig_LPhdr As IntPtr
        Dim d As Long

        ' Seconds since 1970, taken from UTC.
        d = DateDiff("s", "01/01/1970 00:00:00", Now.ToUniversalTime)

        ' This block is only a slot, one pointer wide, that the library fills with a pointer to the
        ' stamp.
        orig_LPhdr = Marshal.AllocCoTaskMem(IntPtr.Size)

        ' LPdebug has an empty body, so these calls have no effect.
        LPdebug("BEFORE 0: ", orig_LPhdr)
        ' The slot is zeroed before the call, so it holds no leftover value from the fresh
        ' allocation.
        Marshal.WriteIntPtr(orig_LPhdr, IntPtr.Zero)
        LPdebug("BEFORE 1: ", orig_LPhdr)
        LPdebug("BEFORE 2: ", orig_LPhdr)

        ' The resource is NUL-terminated for the C side, at 20 bits, with time width 0 and
        ' compress 1.
        If HashcashMint(d, 0, strIn + vbNullChar, 20, 0, orig_LPhdr, 0, 0, 0, 1, 0, 0) > 0 Then
            LPdebug("AFTER 1: ", orig_LPhdr)
            ' The stamp is copied into a .NET string before its native buffer is released in the
            ' next line.
            dll_mint = Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(orig_LPhdr))
            HashcashFree(Marshal.ReadIntPtr(orig_LPhdr))
        Else
            ' The function result stays unset, which the caller's comparison with "" treats as
            ' empty.
            MsgBox("HashcashForOutlook: Error while producing hashcash stamp.", MsgBoxStyle.OkOnly)
        End If
        ' The slot is freed on both paths with FreeCoTaskMem, matching AllocCoTaskMem.
        Marshal.FreeCoTaskMem(orig_LPhdr)

    End Function
End Class
