Namespace Funcion
    ''' <summary>
    ''' Declares no members, so it holds no state or behavior.
    ''' </summary>
    Public Class Funcion
    End Class

    Public Class Cadenas
    End Class
End Namespace
