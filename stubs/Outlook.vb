' Stand-in for the Outlook host (Microsoft.Office.Interop.Outlook): an application that creates and sends
' mail; a sent mail's header block goes to standard output.
Namespace Microsoft.Office.Interop.Outlook
    Public Class Application
        Private ReadOnly explorer As New Explorer
        Public Event ItemSend(Item As Object, ByRef Cancel As Boolean)

        Public Function ActiveExplorer() As Explorer
            Return explorer
        End Function

        ' 0 is olMailItem.
        Public Function CreateItem(type As Integer) As MailItem
            ' This stub ignores the type and always returns a mail item, whereas Outlook creates
            ' an item of the given kind.
            Return New MailItem With {.Application = Me}
        End Function

        Friend Sub RaiseItemSend(item As MailItem, ByRef cancel As Boolean)
            RaiseEvent ItemSend(item, cancel)
        End Sub
    End Class

    Public Class Explorer
        Public ReadOnly Property CommandBars As New Microsoft.Office.Core.CommandBars
    End Class

    Public Class MailItem
        Friend Application As Application
        ' The internet headers that are set on the item, by name.
        Friend ReadOnly Headers As New Dictionary(Of String, Object)
        Public Property [To] As String
        Public Property CC As String
        Public Property BCC As String
        Public Property Subject As String

        Public ReadOnly Property Recipients As Recipients
            Get
                Return New Recipients(Me)
            End Get
        End Property

        ' There is no store to keep the item in.
        Public Sub Save()
        End Sub

        Public Sub Send()
            Dim cancel As Boolean
            Application.RaiseItemSend(Me, cancel)
            If cancel Then Return
            ' Instead of sending, this stub writes To, Cc, Subject and the set headers to standard
            ' output; BCC is never written.
            Console.WriteLine("To: " & [To])
            Console.WriteLine("Cc: " & CC)
            Console.WriteLine("Subject: " & Subject)
            For Each header In Headers
                Console.WriteLine(header.Key & ": " & header.Value)
            Next
        End Sub
    End Class

    Public Class Recipients
        Private ReadOnly all As New List(Of Recipient)

        ' Type 1 is To, 2 CC and 3 BCC.
        Friend Sub New(mail As MailItem)
            For Each field In {(mail.To, 1), (mail.CC, 2), (mail.BCC, 3)}
                For Each address In If(field.Item1, "").Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                    all.Add(New Recipient With {.Address = address.Trim(), .Type = field.Item2})
                Next
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return all.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Recipient
            Get
                Return all(index - 1)
            End Get
        End Property
    End Class

    Public Class Recipient
        Public Property Address As String
        Public Property Type As Integer
    End Class
End Namespace
