' Replacement for Outlook Redemption's SafeMailItem: named properties of a wrapped Outlook mail; those of
' the internet-headers set go out with the mail as headers.
Namespace Redemption
    Public Class SafeMailItem
        Const InternetHeaders As String = "{00020386-0000-0000-C000-000000000046}"
        ' Set and name of each named property; its index is its id, less &H8000.
        Private ReadOnly names As New List(Of String)

        Public Property Item As Microsoft.Office.Interop.Outlook.MailItem

        Public Property Subject As String
            Get
                Return Item.Subject
            End Get
            Set(value As String)
                Item.Subject = value
            End Set
        End Property

        Public Sub Save()
            Item.Save()
        End Sub

        ' The tag holds the id in its high word; its type bits are zero.
        Public Function GetIDsFromNames(guid As String, name As String) As Integer
            If Not names.Contains(guid & name) Then names.Add(guid & name)
            Return (&H8000 + names.IndexOf(guid & name)) << 16
        End Function

        ' The type bits of the tag are ignored.
        Public WriteOnly Property Fields(tag As Integer) As Object
            Set(value As Object)
                Dim name = names((tag >> 16) And &H7FFF)
                If name.StartsWith(InternetHeaders) Then Item.Headers(name.Substring(InternetHeaders.Length)) = value
            End Set
        End Property
    End Class
End Namespace
