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
            Return SyvonixDAL.TableRow.Read("AV_Servers", "ServerId", "ServerName", SyvonixCommon.MachineInfo.GetName)
        End Function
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
