Namespace SentAuditoria
    ' Created by SentDocumentosEntregados; it calls no member.
    Public Class Auditoria
    End Class
End Namespace
