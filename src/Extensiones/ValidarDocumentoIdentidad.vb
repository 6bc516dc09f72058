Imports System.Text.RegularExpressions

Namespace norbeno.Extensiones
    ''' <summary>
    ''' Checks a Spanish DNI (8 digits and the control letter) or NIE (X, Y or Z, 7 digits and the
    ''' control letter). validateCif checks a CIF.
    ''' </summary>
    Public Class ValidarDocumentoIdentidad
        Public Enum TiposDocumentosEnum
            DNI
            NIE
        End Enum

        Private Const LetrasControl As String = "TRWAGMYFPDXBNJZSQVHLCKE"

        Public ReadOnly Property EsCorrecto As Boolean
        Public ReadOnly Property TipoDocumento As TiposDocumentosEnum

        Public Sub New(Documento As String)
            Documento = Documento.Trim.ToUpper
            Dim Numero As String
            If Regex.IsMatch(Documento, "^[0-9]{8}[A-Z]$") Then
                _TipoDocumento = TiposDocumentosEnum.DNI
                Numero = Documento.Substring(0, 8)
            ElseIf Regex.IsMatch(Documento, "^[XYZ][0-9]{7}[A-Z]$") Then
                _TipoDocumento = TiposDocumentosEnum.NIE
                Numero = "XYZ".IndexOf(Documento(0)) & Documento.Substring(1, 7)
            Else
                Return
            End If
            _EsCorrecto = (LetrasControl(Integer.Parse(Numero) Mod 23) = Documento(Documento.Length - 1))
        End Sub

        ''' <summary>
        ''' A letter, 7 digits and the control character: a digit for A, B, E and H, a letter for
        ''' K, P, Q, S, N and W, either for the others.
        ''' </summary>
        Public Shared Function validateCif(Cif As String) As Boolean
            Cif = Cif.Trim.ToUpper
            If Not Regex.IsMatch(Cif, "^[ABCDEFGHJKLMNPQRSUVW][0-9]{7}[0-9A-J]$") Then Return False
            Dim Suma As Integer = 0
            For i As Integer = 1 To 7
                Dim Cifra As Integer = Integer.Parse(Cif(i))
                If i Mod 2 = 1 Then
                    Cifra *= 2
                    Cifra = Cifra \ 10 + Cifra Mod 10
                End If
                Suma += Cifra
            Next
            Dim Control As Integer = (10 - Suma Mod 10) Mod 10
            Dim Digito As Char = Control.ToString()(0)
            Dim Letra As Char = "JABCDEFGHI"(Control)
            Dim Final As Char = Cif(8)
            If "ABEH".Contains(Cif(0)) Then Return Final = Digito
            If "KPQSNW".Contains(Cif(0)) Then Return Final = Letra
            Return Final = Digito OrElse Final = Letra
        End Function
    End Class
End Namespace
