Imports System.Collections.Concurrent
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web
Imports eScript_Dataccess

''' <summary>
''' Outils partagés : textes, fichiers, et l'état commun à toute l'application par Guid de société.
''' </summary>
Public NotInheritable Class TextHelper

    ''' <summary>Tâches en cours, par Guid de société.</summary>
    Public Shared ReadOnly RunningTasks As New ConcurrentDictionary(Of String, Hashtable)
    ''' <summary>Connexions WebSocket des administrateurs, par Guid de société.</summary>
    Public Shared ReadOnly SocketsAdmin As New ConcurrentDictionary(Of String, SOCKETS)
    ''' <summary>Connexions WebSocket des clients, par Guid de société.</summary>
    Public Shared ReadOnly SocketsClient As New ConcurrentDictionary(Of String, SOCKETS)
    ''' <summary>Utilisateurs en attente d'acceptation (Guid utilisateur -> IP-u), par Guid de société.</summary>
    Public Shared ReadOnly Users_Wait_Accept_Splitter_Lvl2 As New ConcurrentDictionary(Of String, Hashtable)

    ''' <summary>Un texte d'erreur rendu sûr à l'intérieur d'une chaîne JSON.</summary>
    Public Shared Function CleanMessage(ByVal Message As String) As String
        Return HttpUtility.JavaScriptStringEncode(Message)
    End Function

    ''' <summary>Somme MD5 (hexadécimal) du contenu d'un fichier.</summary>
    Public Shared Function FileChecksum(ByVal FileName As String) As String
        Using Hash As MD5 = MD5.Create()
            Return BitConverter.ToString(Hash.ComputeHash(File.ReadAllBytes(FileName))).Replace("-", String.Empty)
        End Using
    End Function

    Public Shared Sub CreateFolder(ByVal Folder As String)
        Directory.CreateDirectory(Folder)
    End Sub

End Class
