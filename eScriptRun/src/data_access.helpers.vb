Imports System.IO
Imports System.Net
Imports System.Net.Mail

''' <summary>
''' Constantes et outils du service data_access : balises des textes échangés avec les scripts,
''' codes rendus par les plug-ins, dossiers de la société, envoi des emails, des SMS et de l'historique.
''' </summary>
Partial Public Class data_access

    ''' <summary>Balises qui entourent les noms dans les requêtes des scripts ; RestoreTags() les rend en &lt; et &gt;.</summary>
    Private Const Limit_Open_Tag As String = "&lt;"
    Private Const Limit_Close_Tag As String = "&gt;"
    ''' <summary>Fin de ligne d'un message d'erreur, rendue en &lt;br&gt;.</summary>
    Private Const Limit_Return As String = vbCrLf
    ''' <summary>Ce que deviennent les balises d'un nom : les plug-ins retirent les $$ autour des noms connus.</summary>
    Private Const CONCATENATION As String = "$$"
    ''' <summary>Marque les réponses que ce service a rédigées lui-même (erreurs, comptes rendus).</summary>
    Private Const creator_marker_tag As String = "@ESCRIPTRUN@"

    ''' <summary>Codes rendus par les plug-ins.</summary>
    Private Const Code_UserNoLongerLogged As String = "Nix170"
    Private Const Code_RecordAlreadyExisting As String = "Insert error"
    Private Const Code_UpdatedCxDoesNotExistAtNixxis As String = "Nix006"
    Private Const Code_UpdateRequestError As String = "SYNTAX-7009"

    ''' <summary>Dossier de chaque société : save_description + file_product + Guid_Company + "/".</summary>
    Private Const save_description As String = "~/"
    Private Const file_product As String = "Download_Rubrique/"
    Private Const statistic_file As String = "_"
    Private Const statistic_file_extension As String = ".rtv"

    Private Function RestoreTags(ByVal Message As String) As String
        Return Replace(Replace(Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">")
    End Function

    ''' <summary>Valeur sûre entre les apostrophes où elle est placée.</summary>
    Private Function clean_value(ByVal Value As String) As String
        Return Replace(Value, "'", "''")
    End Function

    Private Sub create_directory(ByVal Folder As String)
        TextHelper.CreateFolder(Folder)
    End Sub

    Private Sub AddAddresses(ByVal List As MailAddressCollection, ByVal Addresses As String)
        If Not String.IsNullOrEmpty(Addresses) Then List.Add(Addresses.Replace(";", ","))
    End Sub

    ''' <summary>Envoie un email (corps HTML, pièces jointes prises dans le dossier target).</summary>
    ''' <returns>String.Empty si l'email est parti, sinon le texte de l'erreur.</returns>
    Private Function create_email(ByVal Server As EMAILSERVER, ByVal Sender As String, ByVal Recipient As String, ByVal copyTo As String, ByVal copyCci As String, ByVal replyTo As String, ByVal Email_Object As String, ByVal Body As String, ByVal Attach As String, ByVal target As String, ByVal extra As String, ByVal plugin As String, ByVal merge As String) As String
        Try
            Using Message As New MailMessage()
                Message.From = New MailAddress(Sender)
                AddAddresses(Message.To, Recipient)
                AddAddresses(Message.CC, copyTo)
                AddAddresses(Message.Bcc, copyCci)
                AddAddresses(Message.ReplyToList, replyTo)
                Message.Subject = Email_Object
                Message.Body = Body
                Message.IsBodyHtml = True
                If Not String.IsNullOrEmpty(Attach) Then
                    For Each Name As String In Attach.Split(";"c)
                        If Name.Trim() <> String.Empty Then Message.Attachments.Add(New Attachment(target + Path.GetFileName(Name.Trim())))
                    Next
                End If
                Using Client As New SmtpClient(Server.SMTP_Address, CInt(Server.SMTP_Port))
                    Client.EnableSsl = Server.SMTP_Ssl
                    If Server.SMTP_User <> String.Empty Then Client.Credentials = New NetworkCredential(Server.SMTP_User, Server.SMTP_Password)
                    Client.Send(Message)
                End Using
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try
        Return String.Empty
    End Function

    ''' <summary>POST d'un formulaire ; String.Empty si le serveur l'accepte, sinon le texte de l'erreur.</summary>
    Private Function PostForm(ByVal Url As String, ByVal Fields As Specialized.NameValueCollection) As String
        Try
            Using Client As New WebClient()
                Client.UploadValues(Url, "POST", Fields)
            End Using
        Catch ex As WebException
            Dim Response As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
            If Response Is Nothing Then Return ex.Message
            Using Reader As New StreamReader(Response.GetResponseStream())
                Return CInt(Response.StatusCode).ToString() + " " + Response.StatusDescription + Limit_Return + Reader.ReadToEnd()
            End Using
        End Try
        Return String.Empty
    End Function

    ''' <summary>Envoie un SMS par le fournisseur de la société.</summary>
    Private Function create_SMS(ByVal Provider As SMSPROVIDER, ByVal Sender As String, ByVal Recipient As String, ByVal Body As String) As String
        Return PostForm(Provider.SMS_Uri, New Specialized.NameValueCollection From {
            {"username", Provider.SMS_Username}, {"apikey", Provider.SMS_Apikey},
            {"from", Sender}, {"to", Recipient}, {"text", Body}})
    End Function

    ''' <summary>Transmet au serveur de configuration l'historique de la session d'un agent.</summary>
    Private Function create_HISTO(ByVal API_Service As String, ByVal Guid_Histo As String, ByVal HISTO As String, ByVal Guid_Company As String) As String
        Return PostForm(API_Service + "Desktop/SaveHistoByGuid", New Specialized.NameValueCollection From {
            {"guid_company", Guid_Company}, {"guid_histo", Guid_Histo}, {"histo", HISTO}})
    End Function

End Class

''' <summary>Serveur SMTP d'une société, tel que le serveur de configuration le décrit.</summary>
Public Class EMAILSERVER
    Public SMTP_Id As Integer = -1
    Public SMTP_Address As String = String.Empty
    Public SMTP_User As String = String.Empty
    Public SMTP_Password As String = String.Empty
    Public SMTP_Port As String = "25"
    Public SMTP_Ssl As Boolean = False
End Class

''' <summary>Fournisseur SMS d'une société, tel que le serveur de configuration le décrit.</summary>
Public Class SMSPROVIDER
    Public SMS_Uri As String = String.Empty
    Public SMS_Username As String = String.Empty
    Public SMS_Apikey As String = String.Empty
End Class
