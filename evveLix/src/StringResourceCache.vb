''' <summary>
''' Chaînes du projet, lues par leur numéro dans les ressources de la bibliothèque (ResourceHelper).
''' Une chaîne absente des ressources vaut String.Empty.
''' </summary>
Friend Module StringResourceCache

    Private ReadOnly Cache As New Dictionary(Of Integer, String)

    Public Function GetString(ByVal Id As Integer) As String
        SyncLock Cache
            Dim Value As String = Nothing
            If Not Cache.TryGetValue(Id, Value) Then
                Try
                    Value = ResourceHelper.GetResourceManager().GetString(Id.ToString(), ResourceHelper.GetResourceCulture())
                Catch ex As Resources.MissingManifestResourceException
                    Value = Nothing
                End Try
                Value = If(Value, String.Empty)
                Cache(Id) = Value
            End If
            Return Value
        End SyncLock
    End Function

End Module
