Namespace Global.SentAuditoria

    ''' <summary>
    ''' Audit trail of the larger system; Ajustes only creates it.
    ''' </summary>
    Public Class Auditoria
    End Class

End Namespace
