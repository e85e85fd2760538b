' Stand-in for the commercial Chilkat mail component, which cannot be had here: only the members
' that the sender service calls. Its licence check stays in force: no unlock code is accepted,
' so every send is refused, as the real component refuses while it is locked. It sends no mail.

Public Class MailMan

    Public SmtpHost As String = ""
    Public SmtpUsername As String = ""
    Public SmtpPassword As String = ""
    Public LastErrorHtml As String = ""

    ''' <summary>Refuses every unlock code.</summary>
    Public Function UnlockComponent(ByVal psUnlockCode As String) As Boolean
        LastErrorHtml = "<p>UnlockComponent: the unlock code is not valid.</p>"
        Return False
    End Function

    ''' <summary>The component stays locked, so nothing is sent.</summary>
    Public Function SendEmail(ByVal poEmail As Email) As Boolean
        LastErrorHtml = "<p>SendEmail: the component is not unlocked.</p>"
        Return False
    End Function

End Class

Public Class Email

    Public From As String = ""
    Public FromName As String = ""
    Public FromAddress As String = ""
    Public Subject As String = ""
    Public Body As String = ""
    Public SendEncrypted As Boolean = False

    Public Sub AddHeaderField(ByVal psName As String, ByVal psValue As String)
    End Sub

    Public Sub AddTo(ByVal psName As String, ByVal psAddress As String)
    End Sub

    Public Sub AddFileAttachment(ByVal psPath As String)
    End Sub

    Public Sub SetEncryptCert(ByVal poCert As Cert)
    End Sub

    Public Sub SetCSP(ByVal poCsp As Csp)
    End Sub

End Class

Public Class Cert

    Public Function SetFromEncoded(ByVal psEncoded As String) As Boolean
        Return False
    End Function

End Class

Public Class Csp

    Public Sub SetProviderMicrosoftEnhanced()
    End Sub

    Public Sub SetEncryptAlgorithm(ByVal psAlgorithm As String)
    End Sub

End Class
