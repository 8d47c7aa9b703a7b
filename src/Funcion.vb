Namespace Funcion
    ' Created by SentDocumentosEntregados; it calls no member.
    Public Class Funcion
    End Class
    Public Class Cadenas
    End Class
End Namespace
