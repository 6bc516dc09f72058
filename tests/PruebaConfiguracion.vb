Imports norbeno.Datos

Public Class PruebaConfiguracion
    <Fact>
    Sub ObtieneJSONBD_LeeLaConfiguracion()
        ' Reads the entry for user "usuariobd" of group GESTION as MySQL; the returned JSON must
        ' carry that entry's user name and database name.
        Dim json As String = BBDD.ObtieneJSONBD("GESTION", "usuariobd", "1", norbeno.Enumeraciones.TipoBD.MySQL)
        Assert.Contains("""Usuario"":""norbeno""", json)
        Assert.Contains("""DataBase"":""gestion""", json)
        ' An unknown user ends in a plain Exception whose message names the user that was asked
        ' for.
        Dim ex = Assert.Throws(Of Exception)(Function() BBDD.ObtieneJSONBD("GESTION", "otro", "1", norbeno.Enumeraciones.TipoBD.MySQL))
        Assert.Equal("Usuario bd otro no encontrado en la configuracion", ex.Message)
    End Sub
End Class
