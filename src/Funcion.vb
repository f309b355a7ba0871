Namespace Global.Funcion

    ''' <summary>
    ''' Shared functions of the larger system; Ajustes only creates it.
    ''' </summary>
    Public Class Funcion
    End Class

End Namespace
