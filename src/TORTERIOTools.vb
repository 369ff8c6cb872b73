Namespace Global.TORTERIO.TORTERIOTools

    ''' <summary>Message list of the CBox modules: the core (and a test) reads what a run reported.</summary>
    Public NotInheritable Class TORTERIOMessaging

        <Flags>
        Public Enum MsgTypes
            Undefined = 0
            ERR = 1
            msgLOG = 32
            msgALL = 128
            All = 255
        End Enum

        Private Shared ReadOnly pMessages As New List(Of String)

        Private Sub New()
        End Sub

        ''' <summary>The messages added so far, oldest first.</summary>
        Public Shared ReadOnly Property Messages As List(Of String)
            Get
                Return pMessages
            End Get
        End Property

        ''' <summary>
        ''' Adds a message (with the exception's message, when given) to the list and echoes it to
        ''' the active document's command line. WithTimeStamp puts the time in front; a Source
        ''' puts its type name in front.
        ''' </summary>
        Public Shared Sub MessageAdd2(Text As String, Optional Ex As Exception = Nothing, Optional MsgType As MsgTypes = MsgTypes.Undefined, Optional WithTimeStamp As Boolean = False, Optional Source As Object = Nothing)
            Dim sMsg As String = Text
            If Ex IsNot Nothing Then sMsg &= " (" & Ex.Message & ")"
            If Source IsNot Nothing Then sMsg = "[" & Source.GetType.Name & "] " & sMsg
            If WithTimeStamp Then sMsg = Now.ToString("HH:mm:ss") & " " & sMsg
            pMessages.Add(sMsg)
            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(sMsg, True, False, (MsgType And MsgTypes.msgLOG) = MsgTypes.msgLOG)
        End Sub

    End Class

End Namespace
