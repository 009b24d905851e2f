' Collects messages for display on a page, HTML-encoding each message's text as it is added so
' ToString can emit the lines without further escaping. ToString writes one message per line in
' the order they were added. Each cPageMessage holds the text, a message type and an optional
' exception.
Imports Welravia.Library.Utils
Public Class CPageMessages
    Inherits CollectionBase

    Public Sub Add(Item As cPageMessage)
        ' Encoding overwrites the item's own Message, so text read back from the item after Add is
        ' already encoded.
        Item.Message = CUtils.HtmlEncode(CLibraryUtils.ForceString(Item.Message))
        List.Add(Item)
    End Sub

    Public Sub Remove(Item As cPageMessage)
        List.Remove(Item)
    End Sub

    Public Overrides Function ToString() As String
        Dim ret As New Text.StringBuilder
        For Each msg As cPageMessage In Me.List
            ret.AppendLine(CLibraryUtils.ForceString(msg.Message))
        Next

        Return ret.ToString

    End Function
End Class

Public Class cPageMessage


    Private m_strMessage As String
    Public Property Message() As String
        Get
            Return m_strMessage
        End Get
        Set(value As String)
            m_strMessage = value
        End Set
    End Property
    Private m_typMessage As cPageMessageType
    Public Property MessageType() As cPageMessageType
        Get
            Return m_typMessage
        End Get
        Set(value As cPageMessageType)
            m_typMessage = value
        End Set
    End Property
    Private m_Exception As Exception
    ''' <summary>
    ''' Read-only; it is set only by the three-argument constructor and is Nothing otherwise.
    ''' </summary>
    Public ReadOnly Property Exception() As Exception
        Get
            Return m_Exception
        End Get
    End Property

    Public Sub New(Message As String, MessageType As cPageMessageType)
        Me.Message = Message
        Me.MessageType = MessageType
        m_Exception = Nothing
    End Sub
    Public Sub New(Message As String, MessageType As cPageMessageType, e As Exception)
        Me.Message = Message
        Me.MessageType = MessageType
        m_Exception = e
    End Sub

End Class
