Imports norbeno
Imports norbeno.Extensiones

Public Class PruebaTextos
    <Fact>
    Sub DocumentosDeIdentidad()
        ' 12345678 mod 23 is 14, which is the index of Z in the DNI letter table, so the letter A
        ' fails.
        Assert.True("12345678Z".EsDNIValido())
        ' In an NIE the leading X counts as 0, and lower-case letters are accepted; 1234567 mod 23
        ' is 19, which gives L.
        Assert.True("x1234567l".EsDNIValido())
        Assert.False("12345678A".EsDNIValido())
        ' Nothing counts as invalid and does not raise an error.
        Assert.False(CType(Nothing, String).EsDNIValido())
        ' For the digits 1234567 in a CIF, the even positions sum to 12 and the doubled odd
        ' positions, digit-summed, give 14; the total of 26 gives control 4, written as the digit
        ' 4 after B and as the letter D after Q.
        Assert.True("B12345674".EsCIFValido())
        Assert.True("Q1234567D".EsCIFValido())
        ' B takes its control as a digit, so the letter form fails.
        Assert.False("B1234567D".EsCIFValido())
        Assert.False("12345678Z".EsCIFValido())
        Assert.Equal(ValidarDocumentoIdentidad.TiposDocumentosEnum.DNI, "12345678Z".TipoDocumentoIdentidad())
        ' In an NIE, Y counts as 1; 11234567 mod 23 is 10, which gives the letter X.
        Assert.Equal(ValidarDocumentoIdentidad.TiposDocumentosEnum.NIE, "Y1234567X".TipoDocumentoIdentidad())
        ' This method does not treat a CIF as an identity document, so it throws.
        Dim ex = Assert.Throws(Of Exception)(Function() "B12345674".TipoDocumentoIdentidad())
        Assert.Equal("No es un documento de identidad correcto", ex.Message)
    End Sub

    <Fact>
    Sub DatosDeContacto()
        ' Surrounding spaces and upper-case letters are accepted.
        Assert.True(" Ana@Example.com ".EsEmailValido())
        Assert.False("ana@".EsEmailValido())
        Assert.False("".EsEmailValido())
        ' Empty entries between or after semicolons are ignored, but every other entry must be a
        ' valid address.
        Assert.True("ana@example.com;;luis@example.com;".EsListaEmailsValida())
        Assert.False("ana@example.com;luis".EsListaEmailsValida())
        ' A mobile number has nine digits starting with 6 or 7, optionally preceded by 34 or +34.
        Assert.True("612345678".EsNumeroTelefonoMovilEspañolValido())
        Assert.True("34612345678".EsNumeroTelefonoMovilEspañolValido())
        Assert.True("+34712345678".EsNumeroTelefonoMovilEspañolValido())
        Assert.False("912345678".EsNumeroTelefonoMovilEspañolValido())
        Assert.False("+3461234567a".EsNumeroTelefonoMovilEspañolValido())
        Assert.True("912345678".EsNumeroTelefonoEspañolValido())
        Assert.True("+34912345678".EsNumeroTelefonoEspañolValido())
        ' A number starting with 9 is accepted here, while one starting with 5 fails and the 00
        ' international prefix is rejected.
        Assert.False("512345678".EsNumeroTelefonoEspañolValido())
        Assert.False("0034912345678".EsNumeroTelefonoEspañolValido())
    End Sub

    <Fact>
    Sub Fechas()
        Assert.Equal(Of Date?)(New Date(2022, 1, 31), "20220131".FechaStringADate())
        ' Six digits are read as yyMMdd, with the year placed in the 1900s.
        Assert.Equal(Of Date?)(New Date(1922, 1, 31), "220131".FechaStringADate())
        Assert.Equal(Of Date?)(New Date(2024, 3, 5), "05/03/2024".FechaStringADate())
        Assert.Equal(Of Date?)(New Date(2024, 3, 5), "2024-03-05".FechaStringADate())
        Assert.Equal(Of Date?)(New Date(2022, 1, 5), "5 de enero de 2022".FechaStringADate())
        ' An impossible date gives Nothing, and passing False makes a failed parse throw instead.
        Assert.Null("31/02/2022".FechaStringADate())
        Assert.Throws(Of Exception)(Function() "no es fecha".FechaStringADate(False))

        Assert.Null("".FechaHoraStringADateTime())
        Assert.Equal(Of Date?)(New Date(2024, 3, 5, 10, 20, 30), "05/03/2024 10:20:30".FechaHoraStringADateTime())
        Assert.Equal(Of Date?)(New Date(2024, 3, 5, 10, 20, 0), "05/03/2024 10:20".FechaHoraStringADateTime())
        Assert.Equal(Of Date?)(New Date(2022, 1, 1, 23, 59, 0), "2022-01-01T23:59".FechaHoraStringADateTime())
        Assert.Equal(Of Date?)(New Date(2022, 1, 1, 23, 59, 0), "20220101 23:59".FechaHoraStringADateTime())
        ' The part after the dot is a decimal hour: 09.50 means nine and a half hours, which is
        ' 9:30.
        Assert.Equal(Of Date?)(New Date(2022, 1, 1, 9, 30, 0), "20220101.0950".FechaHoraStringADateTime())
        Assert.Equal(Of Date?)(New Date(2024, 3, 5, 9, 7, 1), "2024-03-05 09:07:01".FechaHoraStringADateTime())
        Assert.Equal(Of Date?)(New Date(2024, 3, 5, 9, 7, 1), "20240305090701".FechaHoraStringADateTime())
        Assert.Equal(Of Date?)(New Date(2024, 3, 5, 9, 7, 0), "202403050907".FechaHoraStringADateTime())
        Assert.Equal(Of Date?)(New Date(2024, 3, 5), "20240305".FechaHoraStringADateTime())
        ' Four digits on their own give no date.
        Assert.Null("2024".FechaHoraStringADateTime())
        Assert.Throws(Of Exception)(Function() "2024".FechaHoraStringADateTime(False))

        ' The compact form is yyyyMMddHHmmss, and ToMySql uses yyyy-MM-dd HH:mm:ss with a 24-hour
        ' clock.
        Assert.Equal("20240305090701", New Date(2024, 3, 5, 9, 7, 1).FechaHoraAstring())
        Assert.Equal("2024-03-05 21:07:01", ToMySql(New Date(2024, 3, 5, 21, 7, 1)))
    End Sub

    <Fact>
    Sub Horas()
        ' The fraction becomes minutes: 0.5 × 60 = 30, and 0.333 × 60 = 19.98, which rounds to 20.
        Assert.Equal("04:30", "4.5".HoraDecimalASexagesimal())
        Assert.Equal("04:20", "4.333".HoraDecimalASexagesimal())
        ' Hours are not wrapped at 24.
        Assert.Equal("27:15", "27.25".HoraDecimalASexagesimal())
        Assert.Equal("08:00", "8".HoraDecimalASexagesimal())
        ' The leading sign applies to the whole value.
        Assert.Equal(TimeSpan.FromMinutes(-90), "-01:30".HoraStringATimeSpan())
        ' Hours past 24 carry into days, so 25 hours becomes 1 day and 1 hour.
        Assert.Equal(New TimeSpan(1, 1, 0, 5), "25:00:05".HoraStringATimeSpan())
        ' 0.3 × 60 gives 18 minutes, and 0.33 × 60 = 19.8 rounds to 20.
        Assert.Equal(New TimeSpan(44, 18, 0), "44.3".ATimeSpan())
        Assert.Equal(New TimeSpan(4, 20, 0), "4.33".ATimeSpan())
        ' A negative value negates both the hours and the minutes.
        Assert.Equal(New TimeSpan(-1, -30, 0), "-1.5".ATimeSpan())
        Assert.Equal(New TimeSpan(-3, 0, 0), "-3".ATimeSpan())
        ' The output counts total hours, so 26 h 5 min stays 26:05, and Nothing gives 00:00.
        Assert.Equal("26:05", TimeSpanAHoraString(New TimeSpan(26, 5, 0)))
        Assert.Equal("-01:30", TimeSpanAHoraString(TimeSpan.FromMinutes(-90)))
        Assert.Equal("00:00", CType(Nothing, TimeSpan?).TimeSpanAHoraString())
    End Sub

    <Fact>
    Sub CortarYLimpiarTexto()
        ' The shortened result comes back without surrounding spaces.
        Assert.Equal("Hola", " Hola mundo".Acortar(5))
        Assert.Equal("DEF", "ABCDEF".AcortarPorLaIzquierda(3))
        ' The extension is kept and the name before it is cut so the whole is 12 characters: 8
        ' characters plus ".pdf".
        Assert.Equal("informe_.pdf", "informe_final.pdf".AcortarNombreFichero(12))
        ' Shorter text is padded with spaces on the right, and longer text is cut.
        Assert.Equal("AB  ", "AB".LongitudFija(4))
        Assert.Equal("ABC", "ABCDEF".LongitudFija(3))
        Assert.Equal("", CType(Nothing, String).AcortarSinExcepciones(3))
        ' Drops the last 2 characters, and when nothing is left the result is empty.
        Assert.Equal("ABCD", "ABCDEF".RecortarPorElFinal(2))
        Assert.Equal("", "AB".RecortarPorElFinal(2))
        ' Accents are removed and the hyphen becomes a space.
        Assert.Equal("Perez Gil", "Pérez-Gil".ConvierteAAlfanumerico())
        ' Turning kitten into sitting takes two substitutions and one insertion.
        Assert.Equal(3, "kitten".LevenshteinDistance("sitting"))
        ' Curly single and double quotes become straight ones.
        Assert.Equal("'a' ""b""", ("‘a’ " & ChrW(&H201C) & "b" & ChrW(&H201D)).EliminarComillasTipograficas())
        Assert.Equal("Madrid", "mADRID".PrimeraLetraMayusculas())
        ' Only the first letter of each word is raised, and the double space is kept.
        Assert.Equal("Hola  Mundo", "hola  mundo".PrimeraLetraFraseMayusculas())
        Assert.Equal("El Museo del Prado", "el museo del prado".PrimeraLetraFraseMayusculasSinArticulos())
        ' Common words and empty entries are removed, duplicates are dropped, and the first order
        ' is kept.
        Assert.Equal({"casa", "campo"}, New List(Of String) From {"la", "casa", "de", "casa", "campo", ""}.EliminaPalabrasComunes())
        ' Accented letters are dropped rather than replaced, while ñ, digits and spaces stay.
        Assert.Equal("Jos Peña1", "José Peña-1".SoloLetrasYNumeros())
        ' Acute accents become plain vowels but ñ is kept; RemoveDiacritics also turns Ñ into N
        ' and strips grave accents and diaereses.
        Assert.Equal("Cañon ñandu", "Cañón ñandú".ReemplazarAcentos())
        Assert.Equal("Nandu aei", "Ñandú àéï".RemoveDiacritics())
    End Sub

    <Fact>
    Sub Roman8()
        Dim Frase As String = "¿Qué año, señor? ¡Sí, Ñandú!"
        ' Each character maps to exactly one character, so positions match Frase: index 17 is ¡,
        ' 19 is í, 22 is Ñ and 26 is ú.
        Dim Codigos As String = Frase.ConvierteDeWindowsARoman8()
        Assert.Equal(New Integer() {&HB9, AscW("Q"), AscW("u"), &HC5, AscW(" "), AscW("a"), &HB7},
                     Codigos.Substring(0, 7).Select(Function(c) AscW(c)).ToArray())
        Assert.Equal(&HB8, AscW(Codigos(17)))
        Assert.Equal(&HD5, AscW(Codigos(19)))
        Assert.Equal(&HB6, AscW(Codigos(22)))
        Assert.Equal(&HC7, AscW(Codigos(26)))
        ' Converting back restores the original text exactly.
        Assert.Equal(Frase, Codigos.ConvierteDeRoman8AWindows())
        Dim SinAcentos As String = Frase.ConvierteDeWindowsARoman8SinAcentos()
        ' In this form vowels lose their accents, while ñ, Ñ, ¿ and ¡ keep the same codes as in
        ' the full conversion.
        Assert.Equal(ChrW(&HB9) & "Que a" & ChrW(&HB7) & "o, se" & ChrW(&HB7) & "or? " & ChrW(&HB8) & "Si, " & ChrW(&HB6) & "andu!", SinAcentos)
    End Sub

    <Fact>
    Sub EtiquetasYTipos()
        ' The text is read as key=value pairs separated by |, and an absent key gives an empty
        ' string.
        Assert.Equal("2", Rutinas.Ttagi("a=1|b=2|c=3", "b"))
        Assert.Equal("", Rutinas.Ttagi("a=1|b=2", "d"))
        ' FindType runs in a program of its own, which has an entry assembly as the library's callers do.
        Dim FindType = Function(Nombre As String)
                           Dim p = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tests.exe") & """ findtype " & Nombre) With {.UseShellExecute = False, .RedirectStandardOutput = True})
                           ' The output is read to the end before WaitForExit, so a full pipe
                           ' cannot leave the child process blocked.
                           Dim Salida As String = p.StandardOutput.ReadToEnd().Trim()
                           p.WaitForExit()
                           Return Salida
                       End Function
        ' The lookup ignores case and returns the type's real name, while an unknown name prints
        ' "Clase no encontrada".
        Assert.Equal("norbeno.Rutinas", FindType("NORBENO.rutinas"))
        Assert.Equal("Clase no encontrada", FindType("norbeno.NoExiste"))
    End Sub
End Class
