Namespace norbeno.FTP
    ''' <summary>
    ''' Ninguna, the only member, is also zero, the value of any unset field.
    ''' </summary>
    Public Enum SeguridadFTP
        Ninguna
    End Enum
End Namespace
