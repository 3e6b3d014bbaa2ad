' Stand-in for Microsoft Outlook (a host program reached through COM; its interop assembly is not
' on NuGet and Outlook runs on Windows): only the members the browser calls. It keeps what it is given; it sends no mail.
Namespace Outlook
    Public Enum OlItemType
        olMailItem = 0
    End Enum

    Public Class Application
        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        Public Function CreateItem(itemType As OlItemType) As Object
            Return New MailItem
        End Function
    End Class

    Public Class MailItem
        Public ReadOnly Property Attachments As New Attachments
        Public Sub Display(Optional modal As Object = Nothing)
        End Sub
    End Class

    Public Class Attachments
        Private ReadOnly MyFiles As New List(Of String)

        Public Sub Add(source As Object, Optional type As Object = Nothing, Optional position As Object = Nothing, Optional displayName As Object = Nothing)
            MyFiles.Add(CStr(source))
        End Sub
    End Class
End Namespace
