' Sends HTML email through Microsoft Graph as a chosen mailbox, signing in as an application with
' a client secret. The constructor builds one Graph client that every later send reuses.
' SendMailAsync builds a Message with To, optional CC and file attachments, wraps it in a sendMail
' request body and posts it to the sender's user endpoint. BuildRecipients turns each address
' string into a Recipient and keeps the input order.
Imports System
Imports System.Collections.Generic
Imports System.Threading.Tasks
Imports System.IO
Imports Azure.Identity            ' NuGet: Azure.Identity
Imports Microsoft.Graph           ' NuGet: Microsoft.Graph
Imports Microsoft.Graph.Models
Imports Microsoft.Graph.Users.Item.SendMail

Module Email_DobleFactor
    Public Class M365GraphMailer
        Private ReadOnly _graphClient As GraphServiceClient

        ''' <param name="tenantId">Directory (tenant) ID</param>
        ''' <param name="clientId">Application (client) ID</param>
        ''' <param name="clientSecret">Client secret VALUE_DE_VARIABLE_ENTORNO</param>
        Public Sub New(tenantId As String, clientId As String, clientSecret As String)
            Dim credential = New ClientSecretCredential(tenantId, clientId, clientSecret)
            ' The ".default" scope asks for all application permissions already granted to the app
            ' registration, instead of naming single permissions.
            Dim scopes As String() = {"https://graph.microsoft.com/.default"}
            _graphClient = New GraphServiceClient(credential, scopes)
        End Sub
        ''' <summary>
        ''' Addresses are not checked, trimmed or deduplicated, and an empty sequence gives an empty
        ''' list.
        ''' </summary>
        Private Function BuildRecipients(addresses As IEnumerable(Of String)) As List(Of Recipient)
            Dim list As New List(Of Recipient)
            For Each a In addresses
                list.Add(New Recipient With {
                .EmailAddress = New EmailAddress With {
                    .Address = a
                }
            })
            Next
            Return list
        End Function


        ''' <param name="fromUpn">Buzón desde el que se envía (UPN)</param>
        ''' <param name="toAddresses">Lista de destinatarios “Para”</param>
        ''' <param name="subject">Asunto del correo</param>
        ''' <param name="htmlBody">Cuerpo HTML</param>
        ''' <param name="ccAddresses">Lista de destinatarios “CC” (opcional)</param>
        ''' <param name="attachments">Tupple: (NombreArchivoConExtensión, ContenidoBytes)</param>
        ''' <param name="saveToSentItems">Guarda una copia en Elementos enviados</param>
        Public Async Function SendMailAsync(
            fromUpn As String,
            toAddresses As IEnumerable(Of String),
            subject As String,
            htmlBody As String,
            Optional ccAddresses As IEnumerable(Of String) = Nothing,
            Optional attachments As IEnumerable(Of Tuple(Of String, Byte())) = Nothing,
            Optional saveToSentItems As Boolean = True
        ) As Task
            Dim message = New Message With {
            .Subject = subject,
            .Body = New ItemBody With {
                .ContentType = BodyType.Html,
                .Content = htmlBody
            },
            .ToRecipients = BuildRecipients(toAddresses)
        }

            ' When ccAddresses is Nothing, CcRecipients stays unset, so the message carries no CC
            ' recipients.
            If ccAddresses IsNot Nothing Then
                message.CcRecipients = BuildRecipients(ccAddresses)
            End If

            If attachments IsNot Nothing Then
                message.Attachments = New List(Of Attachment)
                ' Item1 of each tuple becomes the attachment's file name, so it should include the
                ' extension, and Item2 is the raw file content.
                For Each attTuple In attachments
                    ' The OdataType value tells Graph which derived attachment type this JSON
                    ' object describes.
                    message.Attachments.Add(New FileAttachment With {
                    .OdataType = "#microsoft.graph.fileAttachment",
                    .Name = attTuple.Item1,
                    .ContentBytes = attTuple.Item2
                })
                Next
            End If

            Dim requestBody = New SendMailPostRequestBody With {
            .Message = message,
            .SaveToSentItems = saveToSentItems
        }

            ' The message is sent from the mailbox named by fromUpn, which the application must be
            ' allowed to send as.
            Await _graphClient.Users(fromUpn).SendMail.PostAsync(requestBody)

        End Function
    End Class
End Module
