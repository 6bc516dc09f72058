Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace norbeno.Extensiones
    Public Module StringExtensions
        ''' <summary>
        ''' True si el string es un DNI Válido o NIE válido
        ''' </summary>
        ''' <param name="DNI"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Function EsDNIValido(DNI As String) As Boolean
            Try
                ' Any exception raised while checking counts as an invalid document.
                Dim valdni As New ValidarDocumentoIdentidad(DNI)
                Return valdni.EsCorrecto
            Catch ex As Exception
                Return False
            End Try
        End Function
        <Runtime.CompilerServices.Extension()>
        Function EsCIFValido(DNI As String) As Boolean
            Try
                ' Any exception counts as an invalid CIF.
                Return ValidarDocumentoIdentidad.validateCif(DNI)
            Catch ex As Exception
                Return False
            End Try
        End Function
        <Runtime.CompilerServices.Extension()>
        Function TipoDocumentoIdentidad(DNI As String) As Extensiones.ValidarDocumentoIdentidad.TiposDocumentosEnum
            Try
                Dim valdni As New ValidarDocumentoIdentidad(DNI)
                If Not valdni.EsCorrecto Then
                    Throw New Exception("No es un documento de identidad correcto")
                End If
                Return valdni.TipoDocumento
            Catch ex As Exception
                ' Every failure, including an invalid document, is rethrown with the same message
                ' and the original as inner exception.
                Throw New Exception(ex.Message, ex)
            End Try
        End Function


        ''' <summary>
        ''' True si el string es un email válido
        ''' </summary>
        ''' <param name="email"></param>
        ''' <returns></returns>
        ''' <remarks>https://msdn.microsoft.com/en-us/library/01escwtf(v=vs.110).aspx</remarks>
        <Runtime.CompilerServices.Extension()>
        Function EsEmailValido(email As String) As Boolean
            Try
                ' Trimmed and lowercased first, so the Address comparison is made on the
                ' normalized text.
                email = Extensiones.NothingAVacio(email).Trim.ToLower
                If Extensiones.NothingAVacio(email) = "" Then
                    Return False
                End If
                Dim addr As New System.Net.Mail.MailAddress(email)
                Return (addr.Address = email)
            Catch ex As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' True si el string es una lista de emails válidos separados por ";"
        ''' </summary>
        ''' <param name="Listaemail"></param>
        ''' <returns></returns>
        ''' <remarks>https://msdn.microsoft.com/en-us/library/01escwtf(v=vs.110).aspx</remarks>
        <Runtime.CompilerServices.Extension()>
        Function EsListaEmailsValida(Listaemail As String) As Boolean
            Try
                If Extensiones.NothingAVacio(Listaemail) = "" Then
                    Return False
                End If
                Dim Emails() As String = Listaemail.Split(";")
                For Each email As String In Emails
                    email = Extensiones.NothingAVacio(email).Trim.ToLower
                    ' Empty entries are skipped, so doubled or trailing ";" do not invalidate the
                    ' list.
                    If email <> "" Then
                        Dim addr As New System.Net.Mail.MailAddress(email)
                        If Not (addr.Address = email) Then
                            ' Thrown only to reach the catch block, which returns False.
                            Throw New Exception("Email incorrecto")
                        End If
                    End If
                Next
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function


        ''' <summary>
        ''' True si es un teléfono móvil español
        ''' </summary>
        ''' <param name="Telefono"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Function EsNumeroTelefonoMovilEspañolValido(Telefono As String) As Boolean
            Telefono = Extensiones.NothingAVacio(Telefono).Trim

            Dim resultado As Boolean = True
            ' Accepted forms are nine digits starting with 6 or 7, eleven digits starting with
            ' "34", or "+34" followed by nine digits, e.g. "+34612345678".
            If Telefono.Length = 9 Then
                If Not (Telefono.StartsWith("6") Or Telefono.StartsWith("7")) Then
                    resultado = False
                End If
            ElseIf Telefono.Length = 11 Then
                If Not Telefono.StartsWith("34") Then
                    resultado = False
                End If
            ElseIf Telefono.Length = 12 Then
                If Not Telefono.StartsWith("+34") Then
                    resultado = False
                End If
            Else
                resultado = False
            End If
            If resultado Then
                ' Starts at index 1 because the prefix test already checked the first character,
                ' which is the "+" in the "+34" form.
                For cont As Integer = 1 To Telefono.Length - 1
                    If Not "1234567890".Contains(Telefono.Substring(cont, 1)) Then
                        resultado = False
                        Exit For
                    End If
                Next
            End If
            Return resultado
        End Function

        ''' <summary>
        ''' True si es un teléfono español validando por las primeras cifras y el formato
        ''' (No valida que sea un numero asignado en España) 
        ''' </summary>
        ''' <param name="Telefono"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Function EsNumeroTelefonoEspañolValido(Telefono As String) As Boolean
            Telefono = Extensiones.NothingAVacio(Telefono).Trim

            Dim resultado As Boolean = True
            If Telefono.Length = 9 Then
                ' Same forms as the mobile check, but nine-digit numbers may start with 6, 7, 8 or
                ' 9.
                If Not (Telefono.StartsWith("6") Or Telefono.StartsWith("7") Or Telefono.StartsWith("8") Or Telefono.StartsWith("9")) Then
                    resultado = False
                End If
            ElseIf Telefono.Length = 11 Then
                If Not Telefono.StartsWith("34") Then
                    resultado = False
                End If
            ElseIf Telefono.Length = 12 Then
                If Not Telefono.StartsWith("+34") Then
                    resultado = False
                End If
            Else
                resultado = False
            End If
            If resultado Then
                For cont As Integer = 1 To Telefono.Length - 1
                    If Not "1234567890".Contains(Telefono.Substring(cont, 1)) Then
                        resultado = False
                        Exit For
                    End If
                Next
            End If
            Return resultado
        End Function

        ''' <summary>
        ''' Convierte una hora en formato decimal (ej. 4.5) a formato HH:mm
        ''' </summary>
        ''' <param name="Cadena"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Function HoraDecimalASexagesimal(Cadena As String) As String
            If Cadena.Contains(".") Then
                ' Only "." counts as the decimal separator, and only the first two decimals are
                ' used, padded on the right: "4.5" reads 50 hundredths, "4.333" reads 33.
                Dim iDecimales As Integer = Cadena.Split(".")(1).PadRight(2, "0").Substring(0, 2)
                ' Hundredths of an hour to minutes: 50 gives 30, 33 gives 19.8, rounded to 20. The
                ' largest input, 99, gives 59.4, so the result stays within 0 to 59.
                Dim Minutos As Double = Math.Min(59, Math.Round(iDecimales * 60 / 100, 0, MidpointRounding.AwayFromZero))
                ' Hours are padded to two digits but not limited: "27.25" gives "27:15".
                Return Cadena.Split(".")(0).PadLeft(2, "0") & ":" & Minutos.ToString.PadLeft(2, "0")
            Else
                Return Cadena.PadLeft(2, "0") & ":00"
            End If
        End Function

        ''' <summary>
        ''' Convierte a Timespan
        ''' </summary>
        ''' <param name="Cadena"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Function HoraStringATimeSpan(Cadena As String) As TimeSpan
            If Cadena = "00:00" Then
                Return New TimeSpan(0)
            Else
                Dim CadenaSinSigno As String = Cadena
                ' The sign is removed before splitting and applied to the whole result, so
                ' "-01:30" is minus 90 minutes.
                If Cadena.StartsWith("-") Then
                    CadenaSinSigno = Cadena.Substring(1)
                End If
                Dim resultado As TimeSpan
                If CadenaSinSigno.Split(":").Length = 3 Then
                    ' Hours above 23 carry into days, so "25:00" gives one day and one hour.
                    ' Non-numeric parts throw.
                    resultado = New TimeSpan(CadenaSinSigno.Split(":")(0), CadenaSinSigno.Split(":")(1), CadenaSinSigno.Split(":")(2))
                Else
                    resultado = New TimeSpan(CadenaSinSigno.Split(":")(0), CadenaSinSigno.Split(":")(1), 0)
                End If
                If Cadena.StartsWith("-") Then
                    resultado = -resultado
                End If
                Return resultado
            End If
        End Function

        ''' <summary>
        ''' Convierte de formatos 'Hora', '44.3', '4.33' a TimeSpan 
        ''' </summary>
        ''' <param name="Cadena"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Function ATimeSpan(Cadena As String) As TimeSpan
            If Cadena = "0" Then
                Return New TimeSpan(0)
            Else
                Dim CadenaSinSigno As String = Cadena
                ' As in HoraStringATimeSpan, the sign applies to the whole value: "-1.5" is minus
                ' 1 hour 30 minutes.
                If Cadena.StartsWith("-") Then
                    CadenaSinSigno = Cadena.Substring(1)
                End If
                Dim resultado As TimeSpan
                If CadenaSinSigno.Contains(".") Then
                    ' The fraction is a part of an hour, not minutes: "4.5" gives 4:30 and "44.3"
                    ' gives 44:18. The minutes are rounded when passed as an Integer, so "4.33"
                    ' gives 19.8, stored as 20.
                    resultado = New TimeSpan(CadenaSinSigno.Split(".")(0), double.Parse("0." & CadenaSinSigno.Split(".")(1), System.Globalization.CultureInfo.InvariantCulture) * 60, 0)
                Else
                    resultado = New TimeSpan(CadenaSinSigno.Split(".")(0), 0, 0)
                End If
                If Cadena.StartsWith("-") Then
                    resultado = -resultado
                End If
                Return resultado
            End If
        End Function


        ''' <summary>
        ''' Si la cadena es NOTHING devuelve a vacio
        ''' </summary>
        ''' <param name="Cadena"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Function NothingAVacio(Cadena As String) As String
            ' Returns "" for Nothing so callers can use Trim and other members without a null
            ' check.
            If Cadena Is Nothing OrElse Cadena Is System.DBNull.Value Then
                Return ""
            Else
                Return Cadena
            End If

        End Function

        ''' <summary>
        ''' Escribe en pantalla
        ''' </summary>
        ''' <param name="aString"></param>
        Sub ImprimirEnConsola(aString As String)
            Console.WriteLine(aString)
        End Sub

        ''' <summary>
        ''' Imprime un string en la consola de depuración
        ''' </summary>
        ''' <param name="aString"></param>
        Sub ImprimirEnConsolaDeDepuracion(aString As String)
            System.Diagnostics.Debug.WriteLine(aString)
        End Sub

        ''' <summary>
        ''' Devuelve los caracteres más a la derecha de la cadena
        ''' </summary>
        ''' <param name="aString"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Public Function AcortarPorLaIzquierda(aString As String, longitud As Integer) As String
            If aString Is Nothing Then Return ""
            aString = aString.Trim()

            Dim resultado As String
            ' Keeps the last longitud characters after trimming: "ABCDEF" with 3 gives "DEF". A
            ' negative longitud makes Substring throw.
            If aString.Length >= longitud Then
                resultado = aString.Substring(aString.Length - longitud, longitud).TrimEnd()
            Else
                resultado = aString
            End If
            Return resultado
        End Function

        ''' <summary>
        ''' si la cadena es muy larga la acorta 
        ''' </summary>
        ''' <param name="aString"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Public Function Acortar(aString As String, longitud As Integer) As String
            If aString Is Nothing Then Return ""
            aString = aString.Trim()

            Dim resultado As String
            If aString.Length >= longitud Then
                ' TrimEnd removes spaces exposed by the cut, so the result can be shorter than
                ' longitud: "Hola mundo" with 5 gives "Hola".
                resultado = aString.Substring(0, longitud).TrimEnd()
            Else
                resultado = aString
            End If
            Return resultado
        End Function

        ''' <summary>
        ''' si la cadena es muy larga la acorta sin tocar la extension 
        ''' </summary>
        ''' <param name="aString"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Public Function AcortarNombreFichero(aString As String, longitud As Integer) As String
            Dim resultado As String
            If aString Is Nothing Then Return ""
            aString = aString.Trim()

            If aString.Length >= longitud Then
                Dim extension As String = IO.Path.GetExtension(aString)
                ' The extension, dot included, is kept whole and the name is cut to make room:
                ' "informe_final.pdf" with 12 gives "informe_.pdf". An extension longer than
                ' longitud makes Substring throw.
                longitud = longitud - extension.Length
                resultado = aString.Substring(0, longitud).TrimEnd() & extension
            Else
                resultado = aString
            End If
            Return resultado
        End Function

        ''' <summary>
        ''' Devuelve la cadena con una longitud fija, cortándola o rellenándola con espacios
        ''' </summary>
        ''' <param name="aString"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Public Function LongitudFija(aString As String, longitud As Integer) As String
            Dim resultado As String
            If aString Is Nothing Then Return ""
            ' Leading spaces are removed before cutting or padding.
            aString = aString.Trim()

            If aString.Length >= longitud Then
                resultado = aString.Substring(0, longitud)
            Else
                ' Non-null input always comes back exactly longitud characters long: "AB" with 4
                ' gives "AB  ". Nothing returns "" without padding.
                resultado = aString.PadRight(longitud, " ")
            End If
            Return resultado
        End Function

        ''' <summary>
        ''' si la cadena es muy larga la acorta sin generar excepción 
        ''' </summary>
        ''' <param name="aString"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Public Function AcortarSinExcepciones(aString As String, longitud As Integer) As String

            Dim resultado As String
            Try
                aString = aString.Trim()

                If aString.Length >= longitud Then
                    resultado = aString.Substring(0, longitud).TrimEnd()
                Else
                    resultado = aString
                End If
            Catch ex As Exception
                ' Nothing, which fails on Trim, and a negative longitud both end here and give "".
                resultado = ""
            End Try
            Return resultado
        End Function

        ''' <summary>
        ''' Quita los "n" últimos caracteres de la cadena
        ''' </summary>
        ''' <param name="aString"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Public Function RecortarPorElFinal(aString As String, longitud As Integer) As String
            Dim resultado As String = ""
            ' Returns "" when the string is Nothing or not longer than longitud: "ABCDEF" with 2
            ' gives "ABCD", "AB" with 2 gives "".
            If aString IsNot Nothing AndAlso aString.Length > longitud Then
                resultado = aString.Substring(0, aString.Length - longitud)
            End If
            Return resultado
        End Function

        ''' <summary>
        ''' convierte una fecha a string formato mysql "yyyy-MM-dd HH:mm:ss"
        ''' </summary>
        ''' <param name="d"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function ToMySql(d As DateTime) As String
            ' 24-hour clock with zero padding, e.g. "2024-03-05 09:07:01".
            Return d.ToString("yyyy-MM-dd HH:mm:ss")
        End Function

        ''' <summary>
        ''' Convierte de Windows a Roman 8
        ''' </summary>
        ''' <param name="CadenaAconvertir"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Function ConvierteDeWindowsARoman8(CadenaAconvertir As String) As String
            ' Characters missing from the source table are copied unchanged.
            Return Extensiones.ConvierteStrings(CadenaAconvertir, codificacion.Caracteres.JuegoCaracteres.WINDOWS, codificacion.Caracteres.JuegoCaracteres.ROMAN8)
        End Function
        ''' <summary>
        ''' Convierte de Windows a Roman 8 quitándole acentos
        ''' </summary>
        ''' <param name="CadenaAconvertir"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Function ConvierteDeWindowsARoman8SinAcentos(CadenaAconvertir As String) As String
            Return Extensiones.ConvierteStrings(CadenaAconvertir, codificacion.Caracteres.JuegoCaracteres.WINDOWS, codificacion.Caracteres.JuegoCaracteres.ROMAN8_SIN_ACENTOS)
        End Function
        ''' <summary>
        ''' Convierte de Roman 8 a Windows
        ''' </summary>
        ''' <param name="CadenaAconvertir"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Function ConvierteDeRoman8AWindows(CadenaAconvertir As String) As String
            Return Extensiones.ConvierteStrings(CadenaAconvertir, codificacion.Caracteres.JuegoCaracteres.ROMAN8, codificacion.Caracteres.JuegoCaracteres.WINDOWS)
        End Function

        ''' <summary>
        ''' Convierte los carateres no alfanúmericos en espacios
        ''' </summary>
        ''' <param name="StringOrigen">Cadena que se va a depurar (convertir)</param>
        ''' <param name="cOrigen">Caracteres a convertir. Por defecto: "ÁÉÍÓÚÜáéíóúü"</param>
        ''' <param name="cDestino">Caracteres convertidos. Deben estar uno a uno con los caracteres a convertir. Por defecto: "AEIOUUaeiouu"</param>
        ''' <param name="cPermitidos">Caracteres que no se convertirán a espacios. Por defecto: "ABCDEFGHIJKLMNÑOPQRSTUVWXYZabcdefghijklmnñopqrstuvwxyz0123456789,."</param>
        ''' <returns></returns>
        <Runtime.CompilerServices.Extension()>
        Function ConvierteAAlfanumerico(StringOrigen As String, Optional cOrigen As String = "ÁÉÍÓÚÜáéíóúü",
                               Optional cDestino As String = "AEIOUUaeiouu",
                               Optional cPermitidos As String = "ABCDEFGHIJKLMNÑOPQRSTUVWXYZabcdefghijklmnñopqrstuvwxyz0123456789,.") As String
            Try
                Dim nLen As Integer = StringOrigen.Length - 1
                Dim nPos As Integer

                Dim ssDest As String = ""
                For i As Integer = 0 To nLen
                    ' cOrigen is checked before cPermitidos, so a character listed in both is
                    ' always translated. Each input character gives exactly one output character:
                    ' "Pérez-Gil" gives "Perez Gil".
                    If cOrigen.Contains(StringOrigen.Substring(i, 1)) Then
                        nPos = cOrigen.IndexOf(StringOrigen.Substring(i, 1))
                        ' cDestino must match cOrigen position by position; a shorter cDestino
                        ' makes Substring throw.
                        ssDest = ssDest & cDestino.Substring(nPos, 1)
                    Else
                        If cPermitidos.Contains(StringOrigen.Substring(i, 1)) Then
                            ssDest = ssDest & StringOrigen.Substring(i, 1)
                        Else
                            ssDest = ssDest & " "
                        End If
                    End If
                Next
                Return ssDest
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Conversor para juegos de caracteres
        ''' </summary>
        ''' <param name="StringOrigen"></param>
        ''' <param name="jcOrigen"></param>
        ''' <param name="jcDestino"></param>
        ''' <returns></returns>
        <Runtime.CompilerServices.Extension()>
        Function ConvierteStrings(StringOrigen As String, jcOrigen As codificacion.Caracteres.JuegoCaracteres, jcDestino As codificacion.Caracteres.JuegoCaracteres) As String
            Try
                Dim juegoOrigen() As Char
                Dim juegoDestino() As Char
                Dim i, j, nResult As Int32
                Dim arrayReturn() As Char

                juegoOrigen = codificacion.Caracteres.juegos(jcOrigen)
                juegoDestino = codificacion.Caracteres.juegos(jcDestino)

                i = juegoOrigen.Length

                arrayReturn = CType(StringOrigen, Char())

                ' juegoOrigen and juegoDestino are matched by position, so the destination table
                ' must be at least as long as the source table. The result always has the same
                ' length as the input.
                For j = 0 To i - 1
                    nResult = 0

                    Do
                        ' InStr searches the unchanged StringOrigen, not arrayReturn, so a
                        ' character that was already replaced is never mapped again by a later
                        ' table entry; mappings do not chain. nResult is 1-based, hence the -1
                        ' when writing into the array.
                        nResult = InStr(nResult + 1, StringOrigen, juegoOrigen(j))
                        If nResult > 0 Then arrayReturn(nResult - 1) = juegoDestino(j)
                    Loop While nResult <> 0

                Next

                Return New String(arrayReturn)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End Function

        ''' <summary>
        ''' cadena de fecha(as) a date
        ''' </summary>
        ''' <param name="Fecha">Puede ser:
        ''' YYYYMMDD
        ''' YYMMDD
        ''' "yyyyMMdd HH:mm:ss" (Las dos últimas partes son hora:minutos:sengundos. Siempre deben de ir juntas. Si se pasan todas deben separarse por ":"  Ej "20220101 23:59:39")
        ''' "yyyyMMdd HH:mm" (Las dos últimas partes son horas y minutos, siempre deben de ir juntas. Ej "20220101 23:59")
        ''' "dd/MM/yyyy HH:mm:ss" (Las dos últimas partes son hora:minutos:sengundos. Siempre deben de ir juntas. Si se pasan todas deben separarse por ":"  Ej "20220101 23:59:39")
        ''' "dd/MM/yyyy HH:mm" (Las dos últimas partes son horas y minutos. Ej "20220101 23:59")
        ''' CUALQUIER SEPARADOR
        ''' </param>
        ''' <param name="NuloSiInvalido">True: Si es inválido da una fecha nula; False: Si es inválido lanza una excepción (Por defecto True)</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Function FechaHoraStringADateTime(Fecha As String, Optional ByVal NuloSiInvalido As Boolean = True) As DateTime?
            Try
                ' In Visual Basic, comparing Nothing with "" is True, so a Nothing input returns
                ' Nothing here instead of failing.
                If Fecha = "0" OrElse Fecha = "" Then
                    Return Nothing
                End If


                If Fecha.Length >= 16 AndAlso Fecha.Substring(2, 1) = "/" Then  ' Formato dd/MM/yyyy HH:mm[:ss]
                    Dim NewFecha As DateTime = FechaStringADate(Fecha.Substring(0, 11), True)
                    Dim Horas() As String = Fecha.Substring(11).Split(":")
                    Dim DHoras As Integer = Horas(0)
                    Dim DMinutos As Integer = Horas(1)
                    Dim DSegundos As Integer = 0
                    If Horas.Length > 2 Then
                        DSegundos = Horas(2)
                    End If
                    Return New DateTime(NewFecha.Year, NewFecha.Month, NewFecha.Day, DHoras, DMinutos, DSegundos)
                ElseIf Fecha.Length = 16 AndAlso Fecha.Substring(10, 1) = "T" Then  ' Formato "yyyy-MM-ddTHH:mm"
                    ' The parts are read at fixed positions, so any separators work:
                    ' "2022-01-01T23:59".
                    Return New DateTime(CInt(Fecha.Substring(0, 4)), CInt(Fecha.Substring(5, 2)), CInt(Fecha.Substring(8, 2)), CInt(Fecha.Substring(11, 2)), CInt(Fecha.Substring(14, 2)), 0)
                ElseIf Fecha.Length >= 14 AndAlso Fecha.Substring(8, 1) = " " Then  ' Formato "yyyyMMdd HH:mm[:ss]"
                    Dim Horas() As String = Fecha.Substring(9).Split(":")
                    Return New DateTime(CInt(Fecha.Substring(0, 4)), CInt(Fecha.Substring(4, 2)), CInt(Fecha.Substring(6, 2)), CInt(Horas(0)), CInt(Horas(1)), If(Horas.Length > 2, CInt(Horas(2)), 0))
                ElseIf Fecha.Contains(".") Then   'YYYYMMDD.HHMMSSFFF
                    ' The digits after the dot are read as hours plus hundredths of an hour, not
                    ' as minutes. Only the first four are used and short ones are padded on the
                    ' right: "20220101.0950" gives 09:30 (50/100*60), and "20220101.12" becomes
                    ' "1200", giving 12:00.
                    Dim iDecimalesHora As Integer = Extensiones.Acortar(Fecha.Split(".")(1), 4).PadRight(4, "0")
                    ' Minutos is a Double passed to an Integer argument, so it is rounded: 33
                    ' hundredths give 19.8, stored as 20.
                    Dim Minutos As Double = (iDecimalesHora Mod 100) / 100 * 60
                    Dim Horas As Double = Math.Truncate(iDecimalesHora / 100)
                    Return New DateTime(CInt(Fecha.Substring(0, 4)), CInt(Fecha.Substring(4, 2)), CInt(Fecha.Substring(6, 2)), Horas, Minutos, 0)
                ElseIf Fecha.Length = 19 Then  ' Formato "yyyy-MM-dd HH:mm:ss"
                    ' Parsed with the current culture, so the order of day and month depends on
                    ' the machine settings.
                    Return DateTime.Parse(Fecha)
                ElseIf Fecha.Length = 14 Then  'YYYYMMDDHHMMSS
                    ' Same layout as produced by FechaHoraAstring.
                    Return New DateTime(CInt(Fecha.Substring(0, 4)), CInt(Fecha.Substring(4, 2)), CInt(Fecha.Substring(6, 2)), CInt(Fecha.Substring(8, 2)), CInt(Fecha.Substring(10, 2)), CInt(Fecha.Substring(12, 2)))
                ElseIf Fecha.Length = 12 Then  'YYYYMMDDHHMM
                    Return New DateTime(CInt(Fecha.Substring(0, 4)), CInt(Fecha.Substring(4, 2)), CInt(Fecha.Substring(6, 2)), CInt(Fecha.Substring(8, 2)), CInt(Fecha.Substring(10, 2)), 0)
                ElseIf Fecha.Length = 11 Then
                    Return FechaStringADate(Fecha, NuloSiInvalido)
                Else 'Es o un formato incorrecto o YYYYMMDD
                    ' Only the first eight characters are read; shorter strings fail in Substring
                    ' and go to the catch block.
                    Return New DateTime(CInt(Fecha.Substring(0, 4)), CInt(Fecha.Substring(4, 2)), CInt(Fecha.Substring(6, 2)), 0, 0, 0)
                End If

            Catch ex As Exception
                If NuloSiInvalido Then
                    Return Nothing
                Else
                    ' The original exception is kept as the inner exception.
                    Throw New Exception(ex.Message, ex)
                End If

            End Try
        End Function

        ''' <summary>
        ''' cadena de fecha(as) a date
        ''' </summary>
        ''' <param name="Fecha">puede ser:
        ''' YYMMDD
        ''' YYYYMMDD
        ''' YY-MM-DD
        ''' YYYY-MM-DD
        ''' DD-MM-YY
        ''' DD-MM-YYYY
        ''' </param>
        ''' <param name="NuloSiInvalido">True: Si es inválido da una fecha nula; False: Si es inválido lanza una excepción (Por defecto True)</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Function FechaStringADate(Fecha As String, Optional ByVal NuloSiInvalido As Boolean = True) As DateTime?
            Dim Resultado As DateTime?
            Try
                ' A Nothing input fails on Trim and is handled by the catch block like any other
                ' invalid date.
                Fecha = Fecha.Trim
                If Fecha = "0" Or Fecha = "" Then
                    Return Nothing
                End If


                Dim sep As String = ""
                If Fecha.Contains("de") Then
                    ' "5 de enero de 2022" becomes "5-enero-2022", which then splits on "-" with
                    ' the month name in the middle part.
                    Fecha = Fecha.Replace(" de ", "-")
                End If
                If Fecha.Contains("-") Then
                    sep = "-"
                End If
                ' A "/" wins over "-" when both appear.
                If Fecha.Contains("/") Then
                    sep = "/"
                End If
                If Fecha.Contains(".") Then
                    'inicio YYYYMMDD-HHMMSSFFFF
                    If Fecha.Split(".")(0).Length >= 8 Then
                        ' Eight or more characters before the first dot means a date followed by a
                        ' time, which is dropped: "20220101.1230" becomes "20220101".
                        Fecha = Fecha.Split(".")(0)
                    Else
                        'Fin YYYYMMDD-HHMMSSFFFF
                        'inicio YY.MM.DD
                        If sep = "" Then
                            ' With fewer than eight characters before the dot and no other
                            ' separator, the dot itself separates the parts, as in "31.01.22".
                            sep = "."
                        End If
                    End If
                End If

                Dim Mes As Integer = 0
                ' Each test overrides the previous one, so the last matching name wins. The short
                ' forms already match the full names. A month found by name replaces the numeric
                ' month part; day and year are still taken by position.
                If Fecha.ToLower.Contains("ene") Or Fecha.ToLower.Contains("enero") Then
                    Mes = 1
                End If
                If Fecha.ToLower.Contains("feb") Or Fecha.ToLower.Contains("febrero") Then
                    Mes = 2
                End If
                If Fecha.ToLower.Contains("mar") Or Fecha.ToLower.Contains("marzo") Then
                    Mes = 3
                End If
                If Fecha.ToLower.Contains("abr") Or Fecha.ToLower.Contains("abril") Then
                    Mes = 4
                End If
                If Fecha.ToLower.Contains("may") Or Fecha.ToLower.Contains("mayo") Then
                    Mes = 5
                End If
                If Fecha.ToLower.Contains("jun") Or Fecha.ToLower.Contains("junio") Then
                    Mes = 6
                End If
                If Fecha.ToLower.Contains("jul") Or Fecha.ToLower.Contains("julio") Then
                    Mes = 7
                End If
                If Fecha.ToLower.Contains("ago") Or Fecha.ToLower.Contains("agosto") Then
                    Mes = 8
                End If
                If Fecha.ToLower.Contains("sep") Or Fecha.ToLower.Contains("septiembre") Then
                    Mes = 9
                End If
                If Fecha.ToLower.Contains("oct") Or Fecha.ToLower.Contains("octubre") Then
                    Mes = 10
                End If
                If Fecha.ToLower.Contains("nov") Or Fecha.ToLower.Contains("noviembre") Then
                    Mes = 11
                End If
                If Fecha.ToLower.Contains("dic") Or Fecha.ToLower.Contains("diciembre") Then
                    Mes = 12
                End If

                If sep = "" Then   'Si es de YYMMDD o YYYYMMDD
                    If Fecha.Length = 6 Then
                        ' Six-digit dates always go to the 1900s: "220131" gives 1922-01-31, while
                        ' a separated two-digit year gets 2000 added below.
                        Fecha = "19" & Fecha
                    End If
                    Resultado = New DateTime(Integer.Parse(Fecha.Substring(0, 4)), Integer.Parse(Fecha.Substring(4, 2)), Integer.Parse(Fecha.Substring(6, 2)))
                Else
                    Dim Partes() As String = Fecha.Split(sep)
                    ' Only a first part of four or more characters is read as the year. "22-01-31"
                    ' is read day first and gives 22 January 2031.
                    If Partes(0).Length >= 4 Then  ' Si es YYYY-MM-DD ó YY-MM-DD
                        Dim NumeroAño As Integer = Integer.Parse(Extensiones.Acortar(Partes(0).Replace(".", ""), 4))
                        If NumeroAño < 100 Then
                            ' Two-digit years go to 2000-2099: "05/03/24" gives 5 March 2024.
                            NumeroAño = NumeroAño + 2000
                        End If
                        If Mes > 0 Then
                            Resultado = New DateTime(NumeroAño, Mes, Integer.Parse(Partes(2)))
                        Else
                            Resultado = New DateTime(NumeroAño, Integer.Parse(Partes(1)), Integer.Parse(Partes(2)))
                        End If
                    Else                          ' Si es DD-MM-YY ó DD-MM-YYYY
                        ' The year is cut to four characters, so text after it is ignored:
                        ' "05/03/2024 10:00" gives 5 March 2024.
                        Dim NumeroAño As Integer = Integer.Parse(Extensiones.Acortar(Partes(2).Replace(".", ""), 4))
                        If NumeroAño < 100 Then
                            NumeroAño = NumeroAño + 2000
                        End If
                        If Mes > 0 Then
                            Resultado = New DateTime(NumeroAño, Mes, Integer.Parse(Partes(0)))
                        Else
                            Resultado = New DateTime(NumeroAño, Integer.Parse(Partes(1)), Integer.Parse(Partes(0)))
                        End If
                    End If
                End If

            Catch ex As Exception
                If NuloSiInvalido Then
                    Return Nothing
                Else
                    Throw New Exception(ex.Message, ex)
                End If

            End Try
            Return Resultado

        End Function

        ''' <summary>
        ''' Convierte una fecha en string formato YYYYMMDDHHMMSS
        ''' </summary>
        ''' <param name="FechaHora"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Function FechaHoraAstring(FechaHora As DateTime) As String
            ' Month to second are padded to two digits but the year is not, so years below 1000
            ' give fewer than 14 characters. 5 March 2024 09:07:01 gives "20240305090701".
            Return FechaHora.Year.ToString & FechaHora.Month.ToString.PadLeft(2, "0") & FechaHora.Day.ToString.PadLeft(2, "0") &
                FechaHora.Hour.ToString.PadLeft(2, "0") & FechaHora.Minute.ToString.PadLeft(2, "0") & FechaHora.Second.ToString.PadLeft(2, "0")
        End Function

        ''' <summary>
        ''' devuelve la distancia de edición escalar.
        ''' </summary>
        ''' <param name="s">string a comparar.</param>
        ''' <param name="t">string a comparar.</param>
        ''' <returns>distancia entre los dos strings. 
        ''' 0 Implica que los dos strings son iguales.</returns>
        ''' <remarks>http://www.merriampark.com/ldvb.htm</remarks>
        <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1804:RemoveUnusedLocals", MessageId:="real")>
        <Runtime.CompilerServices.Extension()>
        Public Function LevenshteinDistance(ByVal s As String, ByVal t As String) As Integer
            Dim i As Integer 'recorre s
            Dim j As Integer 'recorre t
            Dim cost As Integer 'Costo

            Dim n As Integer = s.Length 'longitud de s
            Dim m As Integer = t.Length 'longitud de t
            Dim d(n + 1, m + 1) As Integer 'matriz de valores

            'Paso 1:
            If n = 0 Then 'Si la longitud de s es cero.
                ' An empty string gives the length of the other. A Nothing argument throws on
                ' Length.
                Return m
            End If

            If m = 0 Then 'Si la longitud de t es cero.
                Return n
            End If

            'Paso 2:
            For i = 0 To n
                ' First column and row: the distance from each prefix to the empty string.
                d(i, 0) = i
            Next i

            For j = 0 To m
                d(0, j) = j
            Next j

            'Paso 3:
            For i = 1 To n

                'Paso 4:
                For j = 1 To m

                    'Paso 5:
                    If (t(j - 1) = s(i - 1)) Then
                        cost = 0
                    Else
                        cost = 1
                    End If

                    'Paso 6:
                    d(i, j) = System.Math.Min(System.Math.Min(d(i - 1, j) + 1, d(i, j - 1) + 1), d(i - 1, j - 1) + cost)

                Next j
            Next i

            Return d(n, m)
        End Function

        ''' <summary>
        ''' Elimina las comillas tipográficas.
        ''' </summary>
        ''' <param name="s">string.</param>
        ''' <returns>string sin comillas.</returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Public Function EliminarComillasTipograficas(ByVal s As String) As String
            If Not String.IsNullOrEmpty(s) Then
                ' Curly single and double quotes become straight ones; the length does not change.
                Return s.Replace("‘"c, "'"c).Replace("’"c, "'"c).Replace(ChrW(&H201C), """"c).Replace(ChrW(&H201D), """"c)
            Else
                Return s
            End If
        End Function

        ''' <summary>
        ''' Convierte la primera letra del string en mayúsculas.
        ''' </summary>
        ''' <param name="s">string.</param>
        ''' <returns>string que empieza por mayúscula.</returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Public Function PrimeraLetraMayusculas(ByVal s As String) As String
            If s <> "" Then
                ' The rest of the word is lowercased: "mADRID" gives "Madrid". A Nothing argument
                ' compares equal to "" and returns "".
                Return s.First.ToString.ToUpper & String.Join("", s.Skip(1)).ToLower
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Convierte la primera letra de toda la frase en mayúsculas.
        ''' </summary>
        ''' <param name="s">string a convertir.</param>
        ''' <returns>string convertido.</returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Public Function PrimeraLetraFraseMayusculas(ByVal s As String) As String
            If s.Trim <> "" Then
                ' Splitting on single spaces keeps empty words, so runs of spaces are preserved. A
                ' Nothing argument throws on Trim.
                Dim Palabras() As String = s.Split(" ")
                Dim Nueva As String = ""
                For Each Palabra As String In Palabras
                    Nueva = Nueva & " " & PrimeraLetraMayusculas(Palabra)
                Next
                ' Removes the space added before the first word.
                Return Nueva.Substring(1)
            Else
                Return ""
            End If

        End Function

        ''' <summary>
        ''' Convierte la primera letra de toda la frase en mayúsculas a acepción de los artículos.
        ''' </summary>
        ''' <param name="s">string a convertir.</param>
        ''' <returns>string convertido.</returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Public Function PrimeraLetraFraseMayusculasSinArticulos(ByVal s As String) As String
            If s.Trim <> "" Then
                Dim Palabras() As String = s.Split(" ")
                Dim Nueva As String = ""
                For Each Palabra As String In Palabras
                    Nueva = Nueva & " " & PrimeraLetraMayusculas(Palabra)
                Next
                Nueva = Nueva.Substring(1)
                ' An article is only matched with a space on both sides, so it stays capitalized
                ' as the first or last word: "el museo del prado" gives "El Museo del Prado".
                Nueva = Nueva.Replace(" El ", " el ").Replace(" Y ", " y ").Replace(" Lo ", " lo ").Replace(" La ", " la ").Replace(" Del ", " del ") _
            .Replace(" De ", " de ").Replace(" Los ", " los ").Replace(" Las ", " las ")
                Return Nueva
            Else
                Return ""
            End If

        End Function


        ''' <summary>
        ''' Elimina las palabras comunes del idioma español en la lista de palabras.
        ''' </summary>
        ''' <param name="palabras">List(Of string) lista de palabras a consultar.</param>
        ''' <returns>List(Of string) lista sin palabras comunes.</returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Public Function EliminaPalabrasComunes(ByVal palabras As List(Of String)) As List(Of String)
            'http://www.internetlingua.com/cursos/grama/estudios/gramatica15.htm

            Dim preposiciones() As String = New String() {"a", "ante", "bajo", "cabe", "con", "contra", "de", "desde", "durante", "en", "entre", "hacia",
                        "hasta", "mediante", "para", "por", "segun", "sin", "so", "sobre", "tras", "versus", "", "via",
                        "el", "la", "lo", "los", "las", "un", "una", "uno", "unos", "al", "del", "que", "ya"}

            ' Except compares case-sensitively, so only lowercase, unaccented words match. It also
            ' drops repeated words, keeping the first occurrence of each. The "" entry removes
            ' empty words.
            Return palabras.Except(preposiciones).ToList
        End Function

        ''' <summary>
        ''' valdata el nombre de usuario para evitar trabajar a través de URL (CWE-20: Improper Input Validation )
        ''' </summary>
        ''' <param name="cadena">cadena</param>
        ''' <returns>cadena sin !"·$%&/()=¿?Çç][,+-.:;éÉáÁíÍóÓúÚ</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function SoloLetrasYNumeros(cadena As String) As String
            Dim patron As String = "[^a-zA-Z0-9ñÑ ]"
            ' Accented letters are removed, not replaced: "José Peña" gives "Jos Peña". A Nothing
            ' argument throws.
            Return Text.RegularExpressions.Regex.Replace(cadena, patron, String.Empty)
        End Function

        ''' <summary>
        ''' Reemplaza los acentos por vocales sin acento
        ''' </summary>
        ''' <param name="value">Cadena a tratar</param>
        ''' <returns>Cadena sin acentos</returns>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.Extension()>
        Public Function ReemplazarAcentos(ByVal value As [String]) As [String]
            ' Both strings are matched position by position, spaces included, so they must keep
            ' the same length and order. ñ and Ñ are not in the table and are kept.
            Dim acentos As [Char]() = "àèìòùÀÈÌÒÙ äëïöüÄËÏÖÜ âêîôûÂÊÎÔÛ áéíóúÁÉÍÓÚðÐýÝ ãõÃÕšŠžŽçÇåÅøØ".ToCharArray()
            Dim letras As [Char]() = "aeiouAEIOU aeiouAEIOU aeiouAEIOU aeiouAEIOUdDyY aoAOsSzZcCaAoO".ToCharArray()

            For i As Integer = 0 To acentos.GetUpperBound(0)
                value = value.Replace(acentos(i), letras(i))
            Next
            Return value
        End Function

        ''' <summary>
        ''' Reemplaza los acentos por vocales sin acento
        ''' </summary>
        ''' <param name="text">Cadena a tratar</param>
        ''' <returns>Cadena sin acentos</returns>
        ''' <remarks>https://stackoverflow.com/questions/16532777/remove-diacritics-accents-from-string</remarks>
        <Runtime.CompilerServices.Extension()>
        Function RemoveDiacritics(text As String) As String

            If text IsNot Nothing Then
                ' FormD splits each letter from its accent marks, which are dropped; FormC
                ' recombines what is left. Unlike ReemplazarAcentos this also turns ñ into n:
                ' "Ñandú" gives "Nandu". Nothing gives "".
                Dim normalizedString As String = text.Normalize(NormalizationForm.FormD)
                Dim resultado As New StringBuilder(normalizedString.Length)

                For i As Integer = 0 To normalizedString.Length - 1
                    Dim c As Char = normalizedString(i)
                    Dim categoria As UnicodeCategory = CharUnicodeInfo.GetUnicodeCategory(c)
                    If categoria <> UnicodeCategory.NonSpacingMark Then
                        resultado.Append(c)
                    End If
                Next i
                Return resultado.ToString().Normalize(NormalizationForm.FormC)
            End If
            Return ""
        End Function
    End Module

End Namespace
