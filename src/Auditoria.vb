Namespace SentAuditoria
    ''' <summary>
    ''' Declares the namespace's only type, a public class without members.
    ''' </summary>
    Public Class Auditoria
    End Class
End Namespace
