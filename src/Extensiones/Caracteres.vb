Namespace norbeno.codificacion
    ''' <summary>
    ''' Character tables matched by position, for the upper half of HP Roman-8: each character as
    ''' Windows holds it, the same character at its Roman-8 code, and the same letter without its
    ''' accent (as ReemplazarAcentos does; ñ, Ñ and the signs keep their Roman-8 code).
    ''' </summary>
    Public Class Caracteres
        Public Enum JuegoCaracteres
            WINDOWS
            ROMAN8
            ROMAN8_SIN_ACENTOS
        End Enum

        Private Const Windows As String = "ÀÂÈÊËÎÏ´ˆ¨˜ÙÛ¯Ýý°ÇçÑñ¡¿¤£¥§ƒ¢âêôûáéóúàèòùäëöüÅîØÆåíøæÄìÖÜÉïßÔÁÃãÐðÍÌÓÒÕõŠšÚŸÿÞþ·µ¶¾—¼½ªº«»±"
        Private Const SinAcentos As String = "AAEEEII´ˆ¨˜UU¯Yy°CcÑñ¡¿¤£¥§ƒ¢aeouaeouaeouaeouAiOÆaioæAiOUEißOAAaDdIIOOOoSsUYyÞþ·µ¶¾—¼½ªº«»±"
        Private Shared ReadOnly Roman8 As Integer() = {
            &HA1, &HA2, &HA3, &HA4, &HA5, &HA6, &HA7, &HA8, &HAA, &HAB, &HAC, &HAD, &HAE, &HB0, &HB1, &HB2,
            &HB3, &HB4, &HB5, &HB6, &HB7, &HB8, &HB9, &HBA, &HBB, &HBC, &HBD, &HBE, &HBF, &HC0, &HC1, &HC2,
            &HC3, &HC4, &HC5, &HC6, &HC7, &HC8, &HC9, &HCA, &HCB, &HCC, &HCD, &HCE, &HCF, &HD0, &HD1, &HD2,
            &HD3, &HD4, &HD5, &HD6, &HD7, &HD8, &HD9, &HDA, &HDB, &HDC, &HDD, &HDE, &HDF, &HE0, &HE1, &HE2,
            &HE3, &HE4, &HE5, &HE6, &HE7, &HE8, &HE9, &HEA, &HEB, &HEC, &HED, &HEE, &HEF, &HF0, &HF1, &HF2,
            &HF3, &HF4, &HF5, &HF6, &HF7, &HF8, &HF9, &HFA, &HFB, &HFD, &HFE}

        Public Shared Function juegos(Juego As JuegoCaracteres) As Char()
            Select Case Juego
                Case JuegoCaracteres.ROMAN8
                    Return Roman8.Select(Function(c) ChrW(c)).ToArray()
                Case JuegoCaracteres.ROMAN8_SIN_ACENTOS
                    Return Enumerable.Range(0, Roman8.Length).Select(Function(i) If(SinAcentos(i) = Windows(i), ChrW(Roman8(i)), SinAcentos(i))).ToArray()
                Case Else
                    Return Windows.ToCharArray()
            End Select
        End Function
    End Class
End Namespace
