' Stand-in for the SyvonixExchange part of SyvonixVistaCmn.dll: the server of this machine and
' the mail sender. There is no SMTP server here: mail is delivered as files to the folder that
' the setting MailPickupDirectory names.
Namespace SyvonixExchange

    Public Interface IServer
        ReadOnly Property Id() As Integer
    End Interface

    Public NotInheritable Class ServerFactory
        Private Sub New()
        End Sub

        ''' <summary>The AV_Servers row named after this machine, or Nothing when there is none.</summary>
        Public Shared Function GetCurrentServer() As IServer
            Dim Reader As IDataReader = SyvonixDAL.QueryFactory.GetQuery().GetReader("SELECT ServerId FROM AV_Servers WHERE ServerName=@p0", SyvonixCommon.MachineInfo.GetName)
            If Reader Is Nothing Then Return Nothing
            Try
                If Reader.Read() Then Return New Server(CInt(Reader("ServerId")))
                Return Nothing
            Finally
                Reader.Close()
            End Try
        End Function

        Private Class Server
            Implements IServer
            Private ReadOnly m_Id As Integer

            Public Sub New(ByVal Id As Integer)
                m_Id = Id
            End Sub

            Public ReadOnly Property Id() As Integer Implements IServer.Id
                Get
                    Return m_Id
                End Get
            End Property
        End Class
    End Class

    Public Interface IMailSender
        Sub Send(ByVal Message As Net.Mail.MailMessage)
    End Interface

    Public NotInheritable Class MailFactory
        Private Sub New()
        End Sub

        Public Shared Function GetMailSender() As IMailSender
            Return New PickupMailSender()
        End Function

        Private Class PickupMailSender
            Implements IMailSender

            Public Sub Send(ByVal Message As Net.Mail.MailMessage) Implements IMailSender.Send
                Using Client As New Net.Mail.SmtpClient()
                    Client.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory
                    Client.PickupDirectoryLocation = SyvonixCommon.AppSettings.GetInstance()(SyvonixCommon.AppSettings.eKey.MailPickupDirectory)
                    Client.Send(Message)
                End Using
            End Sub
        End Class
    End Class

End Namespace
