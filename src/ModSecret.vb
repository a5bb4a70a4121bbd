''' <summary>
''' Holds the Microsoft sign-in Client ID in use: read once through ModMsOAuth.LoadClientId and kept.
''' </summary>
Public Module ModSecret

    Private ClientIdCache As String = Nothing

    Public ReadOnly Property OAuthClientId As String
        Get
            If ClientIdCache Is Nothing Then ClientIdCache = ModMsOAuth.LoadClientId()
            Return ClientIdCache
        End Get
    End Property

    ''' <summary>Drops the kept Client ID, so that the next read sees a newly saved one.</summary>
    Public Sub MsOAuthResetClientId()
        ClientIdCache = Nothing
    End Sub

End Module
